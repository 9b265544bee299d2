' Reads and writes a fixed record of a 32-bit integer followed by three raw bytes, so the size is
' the constant 4 + 3.
Imports UPK.Utils.IO
Imports UPK.Utils.PackageProfiles

Namespace Core.Meshes.Statics
    Public Class FStaticMeshUnk5
        Inherits FileDataBase

        Public Property F0 As Integer
        Public Property F4 As Byte()


        Protected Overrides Sub ReadData(reader As IO.Readers.IUBinaryReader, profile As IPackageProfile)
            F0 = reader.ReadInt32()

            Me.F4 = reader.ReadBytes(3)
        End Sub

        Protected Overrides Sub WriteData(writer As IO.Writers.IUBinaryWriter, profile As IPackageProfile)
            writer.WriteInt32(F0)
            ' F4 is written as-is, so the reported size of 7 holds only when it contains exactly
            ' three bytes.
            writer.WriteBytes(F4)
        End Sub

        Public Overrides Function GetCalculatedLocalDataSize(profile As IPackageProfile) As Long
            Return 4 + 3
        End Function
    End Class
End Namespace
