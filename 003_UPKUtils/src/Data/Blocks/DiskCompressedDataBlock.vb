' A compressed disk block tied to an FCompressedChunkBlock entry. The block is not flagged as a
' data chunk, so its data is decompressed as one stream of known size. The overrides add each
' change in uncompressed and disk size to the entry, keeping it in step with the block's data.
Imports UPK.Utils.Compressions
Imports UPK.Utils.PackageProfiles
Imports UPK.Utils.IO
Imports UPK.Utils.IO.Readers

Namespace Data.Blocks
    Public Class DiskCompressedDataBlock : Inherits DiskDataBlockBase

        Private ReadOnly _block As FCompressedChunkBlock


        Public Sub New(fileInfo As System.IO.FileInfo, block As FCompressedChunkBlock, diskOffset As Long, uncompressedOffset As Long, compressionFlag As CompressionFlag, profile As IPackageProfile, storageName As String, uncompData() As Byte)
            MyBase.New(fileInfo, diskOffset, block.DiskSize, uncompressedOffset, block.UncompressedSize, compressionFlag, profile, storageName, uncompData, False)
            If block Is Nothing Then Throw New ArgumentNullException("block")

            _block = block
        End Sub


        Protected Overrides Sub OnDataAppened(uncompDataSizeIncrement As Long)
            MyBase.OnDataAppened(uncompDataSizeIncrement)
            ' Adds the change in uncompressed length reported after inserts or appends.
            _block.UncompressedSize += uncompDataSizeIncrement
        End Sub

        Protected Overrides Sub OnDiskSizeUpdated(oldSize As Long, newSize As Long, increment As Long)
            MyBase.OnDiskSizeUpdated(oldSize, newSize, increment)
            ' Keeps the entry's disk size equal to the block's new disk length.
            _block.DiskSize += increment
        End Sub


    End Class
End Namespace
