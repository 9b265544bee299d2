' A disk block described by an FExtraTableEntryChunk entry, named "PSF block" and loaded straight
' from the file. It is flagged as a data chunk, so its bytes are decompressed and recompressed
' through CompressedChunk in chunk form. Its overrides add every change in uncompressed size, disk
' size and disk offset to the entry, so the table describing the block stays in step when data
' grows or blocks move.
Imports UPK.Utils.Compressions
Imports UPK.Utils.PackageProfiles
Imports UPK.Utils.IO
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.Packages

Namespace Data.Blocks

    Public Class PSFDataBlock : Inherits DiskDataBlockBase

        Private ReadOnly _block As FExtraTableEntryChunk


        Public Sub New(fileInfo As System.IO.FileInfo, block As FExtraTableEntryChunk, compressionFlag As CompressionFlag, profile As IPackageProfile)
            MyBase.New(fileInfo, block.DiskOffset, block.DiskSize, block.UncompressedOffset, block.UncompressedSize, compressionFlag, profile, "PSF block", Nothing, True)
            If block Is Nothing Then Throw New ArgumentNullException("block")
            _block = block
        End Sub


        Protected Overrides Sub OnDataAppened(uncompDataSizeIncrement As Long)
            MyBase.OnDataAppened(uncompDataSizeIncrement)
            _block.UncompressedSize += uncompDataSizeIncrement
        End Sub

        Protected Overrides Sub OnDiskSizeUpdated(oldSize As Long, newSize As Long, increment As Long)
            MyBase.OnDiskSizeUpdated(oldSize, newSize, increment)
            _block.DiskSize += increment
        End Sub

        ''' <summary>
        ''' This entry also records the disk offset, so offset shifts are copied to it as well.
        ''' </summary>
        Protected Overrides Sub OnShiftDiskOffset(shiftOffset As Long)
            MyBase.OnShiftDiskOffset(shiftOffset)
            _block.DiskOffset += shiftOffset
        End Sub

    End Class
End Namespace
