' A disk block stored without compression. It passes CompressionFlag.None and uses the disk size
' as the uncompressed size, so both ranges start with the same length and an insert resizes both.
Imports UPK.Utils.Compressions
Imports UPK.Utils.PackageProfiles
Imports UPK.Utils.IO
Imports UPK.Utils.IO.Readers

Namespace Data.Blocks
    Public Class DiskUncompressedDataBlock : Inherits DiskDataBlockBase


        Public Sub New(fileInfo As System.IO.FileInfo, diskOffset As Long, diskSize As Long, uncompressedOffset As Long, profile As IPackageProfile, storageName As String, uncompData() As Byte)
            MyBase.New(fileInfo, diskOffset, diskSize, uncompressedOffset, diskSize, CompressionFlag.None, profile, storageName, uncompData, False)
        End Sub

    End Class
End Namespace
