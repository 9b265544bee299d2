' Builds DiskCompressedDataBlock objects that read from one file with one compression flag and
' profile, laying out the blocks listed in a chunk header. Disk offsets start just after the
' header, uncompressed offsets start at the chunk's own offset, and both advance by each block's
' sizes. CompressedDataChunkBase also uses CreateBlock to make single blocks when appending.
Imports System.IO
Imports UPK.Utils.Compressions
Imports UPK.Utils.Data.Blocks
Imports UPK.Utils.IO.Readers

Namespace Data.Chunks
    '''<summary>Used for parrelization</summary>
    Public Class PackageBlockFactory
        Private ReadOnly _profile As PackageProfiles.IPackageProfile
        Private ReadOnly _compressionFlag As CompressionFlag
        Private ReadOnly _storageName As String
        Private ReadOnly _fileInfo As FileInfo

        Public Sub New(fileInfo As FileInfo, profile As PackageProfiles.IPackageProfile, compressionFlag As CompressionFlag, storageName As String)
            If fileInfo Is Nothing Then Throw New ArgumentNullException(NameOf(fileInfo))
            _fileInfo = fileInfo
            _storageName = storageName
            _profile = profile
            _compressionFlag = compressionFlag
        End Sub

        Public Function GetBlocks(
                                header As FCompressedChunkHeader,
                                definition As FCompressedChunkDefinition,
                                Optional uncompDataBlocks As IEnumerable(Of Byte()) = Nothing
                                ) As IEnumerable(Of IDataBlock)
            ' Takes the chunk's starting disk and uncompressed offsets from the definition.
            Return GetBlocks(header, definition.DiskDataRange.Offset, definition.UncompressedDataRange.Offset, uncompDataBlocks)
        End Function

        Public Function GetBlocks(
                                header As FCompressedChunkHeader,
                                diskOffset As Long,
                                uncompressedOffset As Long,
                                Optional uncompDataBlocks As IEnumerable(Of Byte()) = Nothing
                                ) As IEnumerable(Of IDataBlock)
            Dim rtnList As New List(Of IDataBlock)
            'Skip the header
            Dim blockDiskOffset As Long = diskOffset + header.GetCalculatedLocalDataSize(_profile)
            Dim blockCompOffset As Long = uncompressedOffset

            'Create compressed chunk blocks
            Dim tmpUncompData As Byte() = Nothing
            For i As Integer = 0 To header.Blocks.Count - 1
                Dim blk As FCompressedChunkBlock = header.Blocks(i)
                ' Supplied data is matched to header entries by position; without it every block
                ' gets Nothing.
                If uncompDataBlocks IsNot Nothing Then
                    tmpUncompData = uncompDataBlocks(i)
                End If
                Dim block As IDataBlock = CreateBlock(blk, blockDiskOffset, blockCompOffset, i, tmpUncompData)
                rtnList.Add(block)

                'Increment offsets
                blockDiskOffset += blk.DiskSize
                blockCompOffset += blk.UncompressedSize
            Next

            Return rtnList
        End Function

        Public Function CreateBlock(
                                block As FCompressedChunkBlock,
                                diskOffset As Long,
                                uncompressedOffset As Long,
                                index As Integer,
                                uncompData As Byte()
                                ) As IDataBlock
            ' Each block is named after the storage name and its index in the header.
            Return New DiskCompressedDataBlock(_fileInfo, block, diskOffset, uncompressedOffset, _compressionFlag, _profile, $"{_storageName} block {index}", uncompData)
        End Function

    End Class

End Namespace
