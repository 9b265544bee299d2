' Reads and writes a TBulkArray of 16-bit indices, optionally followed by one Int32 when the
' profile's HasUnknownInt32 flag calls for it. That trailing value is kept only so it can be
' written back unchanged. Read and Write throw NotSupportedException for profiles that do not
' support the structure.
Imports UPK.Utils.IO
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.PackageProfiles

Namespace Core.Meshes.Statics
    Public Class FIndexBuffer
        Inherits FileDataBase
        Public Property Indices As TBulkArray(Of UInt16ArrayItem)
        Private _unknownInt32 As Integer

        ''' <summary>
        ''' Reports 65535, the largest value a UInt16 element can hold, widened to UInt32.
        ''' </summary>
        Public ReadOnly Property MaxTriangleIndex As UInt32
            Get
                Return UInt16.MaxValue
            End Get
        End Property

        Protected Overrides Sub ReadData(ByVal reader As IUBinaryReader, ByVal profile As IPackageProfile)
            If Not profile.Mesh.FIndexBuffer.IsSupported Then
                Throw New NotSupportedException(profile.Mesh.FIndexBuffer.UnsupportedProfileMessage)
            End If

            Indices = New TBulkArray(Of UInt16ArrayItem)()
            Indices.Read(reader, profile)

            If profile.Mesh.FIndexBuffer.HasUnknownInt32 Then
                _unknownInt32 = reader.ReadInt32(IODataType.Any)
            End If
        End Sub

        Protected Overrides Sub WriteData(ByVal writer As IUBinaryWriter, ByVal profile As IPackageProfile)
            If Not profile.Mesh.FIndexBuffer.IsSupported Then
                Throw New NotSupportedException(profile.Mesh.FIndexBuffer.UnsupportedProfileMessage)
            End If

            Indices.Write(writer, profile)

            If profile.Mesh.FIndexBuffer.HasUnknownInt32 Then
                writer.WriteInt32(_unknownInt32)
            End If
        End Sub

        Public Overrides Function GetCalculatedLocalDataSize(ByVal profile As IPackageProfile) As Long
            Dim size = 0L
            size = size + Indices.GetCalculatedLocalDataSize(profile)
            ' Adds 4 bytes for the trailing Int32 only when the profile includes it, matching the
            ' conditional read and write.
            If profile.Mesh.FIndexBuffer.HasUnknownInt32 Then
                size = size + 4
            End If
            Return size
        End Function
    End Class
End Namespace
