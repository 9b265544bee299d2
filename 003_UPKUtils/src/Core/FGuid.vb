' Holds a 16-byte identifier that is read and written as four unsigned 32-bit values in A to D
' order, plus a text form built only when read.
Imports UPK.Utils.IO
Namespace Core
    Public Class FGuid
        Inherits FileDataBase
#Region "Properties"

        Public Property A As UInt32
        Public Property B As UInt32
        Public Property C As UInt32
        Public Property D As UInt32

        Public Property StringValue As String
#End Region

#Region "Methods"
        Protected Overrides Sub ReadData(reader As IO.Readers.IUBinaryReader, profile As PackageProfiles.IPackageProfile)
            A = reader.ReadUInt32()
            B = reader.ReadUInt32()
            C = reader.ReadUInt32()
            D = reader.ReadUInt32()
            ' Hex gives uppercase digits without padding, so e.g. A = 1 appears as 1, not
            ' 00000001.
            StringValue = String.Format("{0} {1} {2} {3}", Hex(A), Hex(B), Hex(C), Hex(D))
        End Sub
        ''' <summary>
        ''' StringValue is neither written nor refreshed when the properties change.
        ''' </summary>
        Protected Overrides Sub WriteData(writer As IO.Writers.IUBinaryWriter, profile As PackageProfiles.IPackageProfile)
            writer.WriteUInt32(A)
            writer.WriteUInt32(B)
            writer.WriteUInt32(C)
            writer.WriteUInt32(D)
        End Sub
        Public Overrides Function GetCalculatedLocalDataSize(profile As PackageProfiles.IPackageProfile) As Long
            Return 16
        End Function
        Public ReadOnly Property IsEmpty As Boolean
            Get
                ' All four parts must be zero; And evaluates every comparison.
                Return A = 0 And B = 0 And C = 0 And D = 0
            End Get
        End Property
        Public Function Clone() As FGuid
            ' Copies the cached text along with the values, unlike FColor.Clone.
            Return New FGuid With {.A = Me.A, .B = Me.B, .C = Me.C, .D = Me.D, .StringValue = Me.StringValue}
        End Function
        Public Overrides Function ToString() As String
            Return StringValue
        End Function
#End Region
    End Class
End Namespace
