' Builds the list of uncompressed data blocks for a package file. Starting from the blocks already
' known, it fills every gap between them, and the tail after the last one, with disk-backed blocks
' whose disk and uncompressed offsets advance byte for byte. A BlockOffsets cursor records where
' the previous block ended on disk and in uncompressed space, and blocks are visited in
' uncompressed-offset order. Any range larger than 131072 bytes is split into numbered virtual
' blocks of at most that size.
Imports System.IO
Imports UPK.Utils.Core
Imports UPK.Utils.Data.Blocks
Imports UPK.Utils.IO
Imports UPK.Utils.Packages.Info
Imports UPK.Utils.PackageProfiles

Namespace Data

    Public Class DataBlockFactory

        'When reading inside a 13107200 file (ratchet and clank uya ps2 maps zones core file)
        'it fails with exception when reading string (id 1354128068)
        'Reading wrong data. Keeping a constant size of 131072 fix the reading issue
        Private Const UncompressedBlockSize As Long = 131072

        Public Shared Function FillMissingUncompressedData(ByVal fileInfo As FileInfo, profile As IPackageProfile, ByVal blocks As IEnumerable(Of IUncompressedData)) As IEnumerable(Of IUncompressedData)
            Dim result As New List(Of IUncompressedData)

            Dim rangeSize As DataRange = DataRange.FromSize(0, fileInfo.Length)

            ' Sorting makes each gap the space between neighbours, so the input order does not
            ' matter.
            Dim blocksOrdered = blocks.OrderBy(Function(x) x.UncompressedDataRange.Offset).ToArray()

            ' The cursor starts at 0/0, so any data before the first known block becomes a gap
            ' block.
            Dim currentBlockOffsets As New BlockOffsets

            Dim tmp As IEnumerable(Of IUncompressedData) = Nothing

            For Each block In blocksOrdered
                Dim blockOffsets As New BlockOffsets With {.UncompOffset = block.UncompressedDataRange.Offset, .DiskOffset = block.DiskDataRange.Offset}

                ' Gap from the cursor to this block's start. When the block begins at or before
                ' the cursor, nothing is returned and no gap block is added.
                tmp = GetUncompressedDataBlocks(fileInfo, profile, currentBlockOffsets, blockOffsets)
                If tmp IsNot Nothing Then result.AddRange(tmp)

                result.Add(block)

                ' End offsets are inclusive, so +1 gives the next free byte. A block on disk at
                ' 100-199 moves the cursor to 200.
                currentBlockOffsets.DiskOffset = block.DiskDataRange.EndOffset + 1
                currentBlockOffsets.UncompOffset = block.UncompressedDataRange.EndOffset + 1
            Next

            ' Tail bytes after the last block are mapped one-to-one. With a length of 1000, disk
            ' cursor 800 and uncompressed cursor 2000, the tail is disk 800-999 and uncompressed
            ' 2000-2199.
            Dim diskSizeLeft As Long = fileInfo.Length - currentBlockOffsets.DiskOffset
            If diskSizeLeft > 0 Then
                Dim nextBlockOffsets As New BlockOffsets
                ' These are exclusive end offsets, the same as a following block's start.
                nextBlockOffsets.DiskOffset = currentBlockOffsets.DiskOffset + diskSizeLeft
                nextBlockOffsets.UncompOffset = currentBlockOffsets.UncompOffset + diskSizeLeft

                tmp = GetUncompressedDataBlocks(fileInfo, profile, currentBlockOffsets, nextBlockOffsets)
                If tmp IsNot Nothing Then result.AddRange(tmp)
            End If

            Return result
        End Function

        Private Class BlockOffsets
            Public Property DiskOffset As Long
            Public Property UncompOffset As Long
        End Class

        ''' <summary>
        ''' Splits the range into consecutive pieces of at most 131072 bytes, advancing disk and
        ''' uncompressed offsets together. For example, 300000 bytes become 131072 + 131072 + 37856,
        ''' named virtual blocks 0, 1 and 2.
        ''' </summary>
        Public Shared Function CreateUncompressedDataBlocks(ByVal diskOffset As Long, ByVal uncompOffset As Long, ByVal size As Long, ByVal fileInfo As FileInfo, ByVal profile As IPackageProfile, ByVal name As String) As IEnumerable(Of DiskUncompressedDataBlock)
            Dim blocks As New List(Of DiskUncompressedDataBlock)

            ' A size of exactly 131072, or zero, stays one block and keeps the plain name.
            If size <= UncompressedBlockSize Then
                blocks.Add(New DiskUncompressedDataBlock(fileInfo, diskOffset, size, uncompOffset, profile, name, Nothing))
            Else
                Dim tmpDiskOffset = diskOffset
                Dim tmpUncompOffset = uncompOffset
                Dim tmpSize = size

                Dim virtualBlockIndex As Integer = 0
                Do While tmpSize > 0
                    Dim calcSize As Long = Math.Min(tmpSize, UncompressedBlockSize)

                    blocks.Add(New DiskUncompressedDataBlock(fileInfo, tmpDiskOffset, calcSize, tmpUncompOffset, profile, $"{name} (virtual block {virtualBlockIndex})", Nothing))

                    tmpDiskOffset += calcSize
                    tmpUncompOffset += calcSize
                    tmpSize -= calcSize
                    virtualBlockIndex += 1
                Loop
            End If

            Return blocks
        End Function

        ''' <summary>
        ''' nextOffsets is an exclusive end, turned into inclusive ranges by the -1. Only the
        ''' uncompressed size is used, so the disk range supplies just its start offset.
        ''' </summary>
        Private Shared Function GetUncompressedDataBlocks(ByVal fileInfo As FileInfo, profile As IPackageProfile, ByVal startOffsets As BlockOffsets, ByVal nextOffsets As BlockOffsets) As IEnumerable(Of DiskUncompressedDataBlock)
            If startOffsets.UncompOffset < nextOffsets.UncompOffset Then
                Dim diskRange As DataRange = DataRange.FromOffsets(startOffsets.DiskOffset, nextOffsets.DiskOffset - 1)
                Dim uncompRange As DataRange = DataRange.FromOffsets(startOffsets.UncompOffset, nextOffsets.UncompOffset - 1)
                Return CreateUncompressedDataBlocks(diskRange.Offset, uncompRange.Offset, uncompRange.Size, fileInfo, profile, "Uncompressed data")
            End If

            Return Nothing
        End Function

        ''' <summary>
        ''' The same offset is used for disk and uncompressed position, which fits data stored
        ''' without compression.
        ''' </summary>
        Public Shared Function CreateUncompressedDataBlock(ByVal fileInfo As FileInfo, ByVal packageData As IPackageDataInfo, ByVal profile As IPackageProfile) As DiskUncompressedDataBlock
            Return New DiskUncompressedDataBlock(fileInfo, packageData.UncompressedDataRange.Offset, packageData.UncompressedDataRange.Size, packageData.UncompressedDataRange.Offset, profile, packageData.Name, Nothing)
        End Function

    End Class

End Namespace
