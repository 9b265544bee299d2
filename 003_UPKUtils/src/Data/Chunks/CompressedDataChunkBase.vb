' Holds one compressed chunk as a header of block entries followed by the compressed blocks it
' lists, and keeps the header's running sums, the chunk's disk size and the block offsets in step
' as data is inserted or appended. WriteDiskData writes the header through WriteData and then each
' block, checking the writer position at every boundary. InsertData lets existing blocks absorb
' bytes and hands whatever they reject to AppendData, which fills the last block and then adds new
' blocks. Disk size changes go through UpdateDiskSize, whose OnDiskSizeUpdated hook adds them to
' the header's disk sum unless _lockHeaderSumIncrement is set. AppendData needs _blockFactory,
' which a derived class sets.
Imports UPK.Utils.Compressions
Imports UPK.Utils.Data.Blocks
Imports UPK.Utils.IO
Imports UPK.Utils.IO.Readers

Namespace Data.Chunks
    Public MustInherit Class CompressedDataChunkBase
        Inherits DataChunkBase

        ''' <summary>Used for parallelism</summary>
        Protected _blockFactory As PackageBlockFactory
        ''' <summary>
        ''' Filled by reading or replaced by a derived constructor; its list of block entries sets
        ''' the local (header) size, so adding entries moves the first block's disk offset.
        ''' </summary>
        Protected _header As New FCompressedChunkHeader
        ''' <summary>
        ''' Added to the storage name by derived classes; AppendData adds its marker on every call,
        ''' so repeated appends repeat the text.
        ''' </summary>
        Protected _storageNameSuffix As String

        ''' <summary>
        ''' Set only around the UpdateDiskSize call for header growth, because header bytes belong
        ''' to the chunk's disk size but not to the blocks' disk sum.
        ''' </summary>
        Private _lockHeaderSumIncrement As Boolean

        ''' <summary>Local offset</summary>
        Public Overrides Function GetCalculatedLocalDataSize(profile As PackageProfiles.IPackageProfile) As Long
            Return _header.GetCalculatedLocalDataSize(profile)
        End Function

        Public Overrides Sub WriteDiskData(writer As IO.Writers.IUBinaryWriter, profile As PackageProfiles.IPackageProfile)
            ' Me.Write must start at the chunk offset and stop exactly at the end of the header,
            ' and the blocks must then end one byte past the disk range; Validation raises any
            ' mismatch.
            Validation.ValidateWriterPos(Me.GetType, writer.Position, Me.DiskDataRange.Offset)
            Me.Write(writer, profile)

            Dim expectedLocalSize = _header.GetCalculatedLocalDataSize(profile)
            Validation.ValidateWriterPos(Me.GetType, writer.Position, Me.DiskDataRange.Offset + expectedLocalSize)
            For i As Integer = 0 To Me.DataBlocks.Count - 1
                Me.DataBlocks(i).WriteDiskData(writer, profile)
            Next
            Validation.ValidateWriterPos(Me.GetType, writer.Position, Me.DiskDataRange.EndOffset + 1)
        End Sub

        ''' <summary>
        ''' Each block from the one holding the offset onward gets the pending bytes and returns
        ''' what did not fit within MaxBlockSize, and that remainder becomes the next block's input.
        ''' Blocks ending before the offset are skipped.
        ''' </summary>
        Public Overrides Sub InsertData(uncompressedOffset As Long, size As Integer, profile As PackageProfiles.IPackageProfile)
            Dim unprocessedData As Byte() = ByteArrays.Create(size)
            Dim block As IDataBlock
            Dim blockDiskSize As Integer
            For i As Integer = 0 To Me.DataBlocks.Count - 1
                block = Me.DataBlocks(i)
                If uncompressedOffset > block.UncompressedDataRange.EndOffset Then
                    Continue For
                End If
                unprocessedData = block.InsertData(uncompressedOffset, unprocessedData, Me._header.MaxBlockSize)
            Next

            ' Example: inserting 500 bytes where blocks take 300 leaves 200; here 300 is added to
            ' the uncompressed sum and reported, and AppendData adds and reports the other 200, so
            ' the totals still grow by 500.
            If unprocessedData.Length > 0 Then
                'Call appened
                blockDiskSize = size - unprocessedData.Length
                Me._header.Sum.UncompressedSize += blockDiskSize
                Me.OnDataAppened(blockDiskSize)

                AppendData(unprocessedData, profile)
            Else
                ' Everything fit in existing blocks, so the whole size is counted once.
                Me._header.Sum.UncompressedSize += size
                Me.OnDataAppened(size)
            End If
        End Sub

        ''' <summary>
        ''' Fills the space left in the last block, then adds new blocks, then accounts for the
        ''' header getting longer. There must be at least one block already, since Last throws on an
        ''' empty sequence.
        ''' </summary>
        Public Overrides Sub AppendData(uncompressedData() As Byte, profile As PackageProfiles.IPackageProfile)
            Dim totalUncompressedSize As Integer = uncompressedData.Count

            Dim lastBlock As IDataBlock = Me.DataBlocks.Last
            ' Clamped at zero so an over-full last block never yields negative space; e.g.
            ' MaxBlockSize 1000 and a 700 byte last block leave 300.
            Dim partialBlockSpaceRemaining As Long = Math.Max(0, Me._header.MaxBlockSize - CInt(lastBlock.UncompressedDataRange.Size))

            'Optimisation: Maximise the amount that can be appened to the last block before splitting
            Dim newUncompChunks As IEnumerable(Of Byte()) = {}
            Dim extendedLastBlock As Boolean = False
            ' When space remains, only the first piece of the split goes into the last block;
            ' extendedLastBlock is cleared after that first pass, so every later piece becomes a
            ' new block.
            If partialBlockSpaceRemaining > 0 Then
                'Extend last block with data until it's satuarated, need to rebuild all those below it
                newUncompChunks = Compressor.SplitUncompressedData(uncompressedData, Me._header.MaxBlockSize, partialBlockSpaceRemaining)
                extendedLastBlock = True
            Else
                'Last block was full, just append new blocks like normal
                newUncompChunks = Compressor.SplitUncompressedData(uncompressedData, Me._header.MaxBlockSize)
            End If


            'Loop through new blocks and add them in
            Dim lastKnwonLocalDataSize As Long = Me._header.GetCalculatedLocalDataSize(profile)
            'This WILL be the last block
            Dim blockDiskOffset As Long = lastBlock.DiskDataRange.EndOffset + 1
            ' The header size is captured before any entries are added so its growth can be
            ' measured afterwards; new blocks start right after the current last block in both
            ' disk and uncompressed space.
            Dim blockCompOffset As Long = lastBlock.UncompressedDataRange.EndOffset + 1
            Dim blockIndex As Integer = Me.DataBlocks.Count
            For i As Integer = 0 To newUncompChunks.Count - 1
                Dim uncompData As Byte() = newUncompChunks(i)
                Dim dataBlock As IDataBlock

                If extendedLastBlock Then
                    'Recompress the last block and insert into the block array
                    Dim origBlockDiskSize As Long = lastBlock.DiskDataRange.Size
                    Dim origBlockUncompressSize As Long = lastBlock.UncompressedDataRange.Size

                    Dim lastDataBlock As IDataBlock = Me.DataBlocks.Last
                    lastDataBlock.AppendData(uncompData, profile)

                    Dim newDiskIncrease As Long = lastBlock.DiskDataRange.Size - origBlockDiskSize
                    Dim newUncompressIncrease As Long = lastBlock.UncompressedDataRange.Size - origBlockUncompressSize
                    Me._header.Sum.UncompressedSize += newUncompressIncrease
                    Me.UpdateDiskSize(Me.DiskDataRange.Size + newDiskIncrease)

                    extendedLastBlock = False 'Reset the flag just-in-case - covers lines below from firing
                Else
                    'Create a new block
                    Dim newUncompressedDataSize As Integer = uncompData.Count
                    ' The header entry starts with equal disk and uncompressed sizes; the chunk
                    ' then grows by the disk size of the data block built from it.
                    Dim block As FCompressedChunkBlock = FCompressedChunkBlock.Create(newUncompressedDataSize, newUncompressedDataSize)
                    Me._header.AddBlock(block)
                    Me._header.Sum.UncompressedSize += block.UncompressedSize

                    'Create a new data block
                    dataBlock = Me._blockFactory.CreateBlock(block, blockDiskOffset, blockCompOffset, blockIndex, uncompData)
                    ' Links the new block after the current last one before the chunk size is
                    ' grown.
                    Me.AppendBlock(dataBlock)

                    'Do not add in compressed size to the sum here because the OnDiskSizeUpdated() below will do it

                    'Increment the disk size
                    Me.UpdateDiskSize(Me.DiskDataRange.Size + dataBlock.DiskDataRange.Size)
                End If


                'Increment offsets
                blockDiskOffset = Me.DataBlocks.Last.DiskDataRange.EndOffset + 1
                ' Offsets are read back from the actual last block instead of being added up, so
                ' they hold whether this pass extended a block or made a new one.
                blockCompOffset = Me.DataBlocks.Last.UncompressedDataRange.EndOffset + 1
                blockIndex = Me.DataBlocks.Count
            Next

            'Update the first block (at lower level) shift
            Dim newLocalDataSize = Me._header.GetCalculatedLocalDataSize(profile)
            ' New header entries lengthen the header, so the first block moves by the difference;
            ' e.g. a header going from 48 to 64 bytes shifts it by 16.
            Dim firstBlockDiskOffsetShift As Long = newLocalDataSize - lastKnwonLocalDataSize
            Me.DataBlocks.First.ShiftDiskOffset(firstBlockDiskOffsetShift)

            'This will increment the disk size of this chunk at a higher level
            'It also increments the header below so tell it not to
            Me._lockHeaderSumIncrement = True
            Me.UpdateDiskSize(Me.DiskDataRange.Size + firstBlockDiskOffsetShift)
            Me._lockHeaderSumIncrement = False

            Me._storageNameSuffix &= " (Extended with new data)"

            ' Reported once with the full input length so a derived class grows its uncompressed
            ' size in one step.
            Me.OnDataAppened(totalUncompressedSize)
        End Sub

        ''' <summary>
        ''' Hook for derived classes to grow their own uncompressed size; it does nothing here.
        ''' </summary>
        Protected Overridable Sub OnDataAppened(uncompressedSizeIncrement As Integer)
        End Sub

        Protected Overrides Sub WriteData(writer As IO.Writers.IUBinaryWriter, profile As PackageProfiles.IPackageProfile)
            ' Only the header is written here; the blocks are written by WriteDiskData.
            Dim localDataSize = Me._header.GetCalculatedLocalDataSize(profile)
            Validation.ValidateWriterPos(Me.GetType, writer.Position, Me.DiskDataRange.Offset)
            Me._header.Write(writer, profile)
            Validation.ValidateWriterPos(Me.GetType, writer.Position, Me.DiskDataRange.Offset + localDataSize)
        End Sub

        ''' <summary>
        ''' Disk size changes count toward the header's block disk sum, except while the
        ''' header-growth update holds the lock.
        ''' </summary>
        Protected Overrides Sub OnDiskSizeUpdated(oldSize As Long, newSize As Long, increment As Long)
            MyBase.OnDiskSizeUpdated(oldSize, newSize, increment)
            If Not Me._lockHeaderSumIncrement Then
                Me._header.Sum.DiskSize += increment
            End If
        End Sub
    End Class

End Namespace
