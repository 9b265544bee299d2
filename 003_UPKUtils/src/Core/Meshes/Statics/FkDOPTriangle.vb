' Serializes four integers whose width in the stream is picked by the profile's UseLegacyInt32
' flag: 32 bits each when it is set, 16 bits otherwise. In memory they are always Integer, so
' reading, writing and sizing must use the same profile setting to keep the layout intact. Reading
' and writing throw NotSupportedException for profiles that mark the structure unsupported.
Imports UPK.Utils.IO
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.PackageProfiles

Namespace Core.Meshes.Statics
    Public Class FkDOPTriangle
        Inherits FileDataBase
        Public Property F0 As Integer
        Public Property F2 As Integer
        Public Property F4 As Integer
        Public Property F6 As Integer

        Protected Overrides Sub ReadData(ByVal reader As IUBinaryReader, ByVal profile As IPackageProfile)
            If Not profile.Mesh.FkDOPTriangle.IsSupported Then
                Throw New NotSupportedException(profile.Mesh.FkDOPTriangle.UnsupportedProfileMessage)
            End If

            If profile.Mesh.FkDOPTriangle.UseLegacyInt32 Then
                F0 = reader.ReadInt32(IODataType.Any)
                F2 = reader.ReadInt32(IODataType.Any)
                F4 = reader.ReadInt32(IODataType.Any)
                F6 = reader.ReadInt32(IODataType.Any)
            Else
                ' Each Int16 is sign-extended into an Integer, so a stored 0xFFFF comes back as
                ' -1.
                F0 = reader.ReadInt16()
                F2 = reader.ReadInt16()
                F4 = reader.ReadInt16()
                F6 = reader.ReadInt16()
            End If
        End Sub

        Protected Overrides Sub WriteData(ByVal writer As IUBinaryWriter, ByVal profile As IPackageProfile)
            If Not profile.Mesh.FkDOPTriangle.IsSupported Then
                Throw New NotSupportedException(profile.Mesh.FkDOPTriangle.UnsupportedProfileMessage)
            End If

            If profile.Mesh.FkDOPTriangle.UseLegacyInt32 Then
                writer.WriteInt32(F0)
                writer.WriteInt32(F2)
                writer.WriteInt32(F4)
                writer.WriteInt32(F6)
            Else
                ' CShort throws OverflowException for values outside the Int16 range, so fields
                ' set in memory must fit in 16 bits when writing in this mode.
                writer.WriteInt16(CShort(F0))
                writer.WriteInt16(CShort(F2))
                writer.WriteInt16(CShort(F4))
                writer.WriteInt16(CShort(F6))
            End If
        End Sub

        Public Overrides Function GetCalculatedLocalDataSize(ByVal profile As IPackageProfile) As Long
            Dim size As Long
            ' The four fields give 4 × 4 = 16 bytes in legacy mode and 4 × 2 = 8 otherwise.
            If profile.Mesh.FkDOPTriangle.UseLegacyInt32 Then
                size = 4 * 4
            Else
                size = 2 * 4
            End If
            Return size
        End Function
    End Class
End Namespace
