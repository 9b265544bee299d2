' Round-trips a fixed 6-byte node: three raw bytes in Mins followed by three in Maxs, with no
' profile dependence.
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.PackageProfiles

Namespace Core.Meshes.Statics
    Public Class FkDOPNode
        Inherits FileDataBase
        Public Property Mins As Byte()
        Public Property Maxs As Byte()

        Protected Overrides Sub ReadData(ByVal reader As IUBinaryReader, ByVal profile As IPackageProfile)
            Mins = reader.ReadBytes(3)
            Maxs = reader.ReadBytes(3)
        End Sub

        Protected Overrides Sub WriteData(ByVal writer As IUBinaryWriter, ByVal profile As IPackageProfile)
            writer.WriteBytes(Mins)
            writer.WriteBytes(Maxs)
        End Sub

        Public Overrides Function GetCalculatedLocalDataSize(ByVal profile As IPackageProfile) As Long
            ' The size is 3 + 3 bytes. WriteData emits the arrays as stored, so each must keep
            ' exactly three bytes for this count to match.
            Return 6
        End Function
    End Class
End Namespace
