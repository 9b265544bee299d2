' Serializes two FVector values, V1 then V2, back to back. The byte count is whatever the two
' vectors report, with nothing added between them.
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.PackageProfiles

Namespace Core.Meshes.Statics
    Public Class FkDOPBounds
        Inherits FileDataBase
        Public Property V1 As FVector
        Public Property V2 As FVector

        ''' <summary>
        ''' New vectors are created on each read, so values from an earlier read are replaced rather
        ''' than overwritten in place.
        ''' </summary>
        Protected Overrides Sub ReadData(ByVal reader As IUBinaryReader, ByVal profile As IPackageProfile)
            V1 = New FVector()
            V1.Read(reader, profile)
            V2 = New FVector()
            V2.Read(reader, profile)
        End Sub

        Protected Overrides Sub WriteData(ByVal writer As IUBinaryWriter, ByVal profile As IPackageProfile)
            V1.Write(writer, profile)
            V2.Write(writer, profile)
        End Sub

        Public Overrides Function GetCalculatedLocalDataSize(ByVal profile As IPackageProfile) As Long
            Return 0 + V1.GetCalculatedLocalDataSize(profile) + V2.GetCalculatedLocalDataSize(profile)
        End Function
    End Class
End Namespace
