' Round-trips a fixed 8-byte record: four raw weight bytes followed by four raw bone bytes, with
' no profile checks.
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.PackageProfiles

Namespace Core.Meshes.Skeletals
    Public Class FVertexInfluence
        Inherits FileDataBase
        Public Property Weights As Byte()
        Public Property Bones As Byte()

        Protected Overrides Sub ReadData(ByVal reader As IUBinaryReader, ByVal profile As IPackageProfile)
            Weights = reader.ReadBytes(4)
            Bones = reader.ReadBytes(4)
        End Sub

        Protected Overrides Sub WriteData(ByVal writer As IUBinaryWriter, ByVal profile As IPackageProfile)
            writer.WriteBytes(Weights)
            writer.WriteBytes(Bones)
        End Sub

        Public Overrides Function GetCalculatedLocalDataSize(ByVal profile As IPackageProfile) As Long
            ' The two 4-byte arrays give 8. WriteData emits the arrays as stored, so each must
            ' stay four bytes long for this count to hold.
            Return 4 * 2
        End Function
    End Class
End Namespace
