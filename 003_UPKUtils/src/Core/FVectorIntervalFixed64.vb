' Stores a position as four signed 16-bit integers. X, Y and Z are offsets from a mesh origin,
' scaled by the mesh extension into the ±32767 range, and W is carried through unchanged. The
' record is always 8 bytes on disk. Decoding needs the same origin and extension that were used to
' encode, and this type does not keep them.
Imports UPK.Utils.IO
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.PackageProfiles

Namespace Core
    Public Class FVectorIntervalFixed64
        Inherits FileDataBase

        Private _X As Short
        Private _Y As Short
        Private _Z As Short
        Private _W As Short
        Private _StringValue As String

        Public Property X As Short
                Get
                    Return _X
                End Get
                Set(value As Short)
                    _X = value
                End Set
            End Property

        Public Property Y As Short
                Get
                    Return _Y
                End Get
                Set(value As Short)
                    _Y = value
                End Set
            End Property

        Public Property Z As Short
                Get
                    Return _Z
                End Get
                Set(value As Short)
                    _Z = value
                End Set
            End Property

        Public Property W As Short
                Get
                    Return _W
                End Get
                Set(value As Short)
                    _W = value
                End Set
            End Property

        Public Property StringValue As String
            Get
                Return _StringValue
            End Get
            Set(value As String)
                _StringValue = value
            End Set
        End Property

        Public Sub New()
        End Sub

        Public Sub New(vector As FVector, meshOrigin As FVector, meshExtension As FVector, w As Short)
            ' Example: with origin 0 and extension 2, an X of 1 gives 1 / 2 * 32767 = 16383.5. The
            ' offset must stay within one extension of the origin, or the narrowing below
            ' overflows.
            Dim values = (vector - meshOrigin) / meshExtension * 32767.0F
            ' CShort rounds halves to even, so 16383.5 becomes 16384. It throws OverflowException
            ' for values outside -32768..32767.
            X = CShort(values.X)
            Y = CShort(values.Y)
            Z = CShort(values.Z)
            Me.W = w
        End Sub

        Protected Overrides Sub ReadData(reader As IUBinaryReader, profile As IPackageProfile)
            X = reader.ReadInt16()
            Y = reader.ReadInt16()
            Z = reader.ReadInt16()
            W = reader.ReadInt16()
            ' StringValue is filled only here or by its setter, so an instance built by the
            ' encoding constructor returns Nothing from ToString.
            StringValue = $"X:{X}, Y:{Y}, Z:{Z}, W:{W}"
        End Sub

        Protected Overrides Sub WriteData(writer As IUBinaryWriter, profile As IPackageProfile)
            writer.WriteInt16(X)
            writer.WriteInt16(Y)
            writer.WriteInt16(Z)
            writer.WriteInt16(W)
        End Sub

        Public Overrides Function GetCalculatedLocalDataSize(profile As IPackageProfile) As Long
            ' Four Int16 fields at two bytes each, with nothing that depends on the profile.
            Return 8
        End Function

        Public Function ToVector(meshOrigin As FVector, meshExtension As FVector) As FVector
            ' W takes no part in decoding. Each axis is divided in Double and then narrowed to
            ' Single.
            Return New FVector With {.X = CSng(X / 32767.0R * meshExtension.X + meshOrigin.X),
            .Y = CSng(Y / 32767.0R * meshExtension.Y + meshOrigin.Y),
            .Z = CSng(Z / 32767.0R * meshExtension.Z + meshOrigin.Z)}
        End Function

        Public Overrides Function ToString() As String
            Return StringValue
        End Function
    End Class
End Namespace
