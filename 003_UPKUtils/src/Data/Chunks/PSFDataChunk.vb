' Wraps one PSF table entry as a data chunk. The constructor builds one PSFDataBlock for each
' chunk item of the entry, so reading from a stream does nothing. Callers read or overwrite whole
' blocks by index. An overwrite replaces a block's bytes in place and marks the block dirty.
' Inserting and appending throw, and definition shifts do nothing, so the chunk keeps the disk and
' uncompressed layout the entry gives.
Imports System.IO
Imports UPK.Utils.Compressions
Imports UPK.Utils.Data.Blocks
Imports UPK.Utils.IO
Imports UPK.Utils.Packages
Imports UPK.Utils.PackageProfiles


Namespace Data.Chunks
    ''' <summary>
    ''' Can be an uncompressed or compressed data chunk
    ''' </summary>
    ''' <remarks></remarks>
    Public Class PSFDataChunk
        Inherits DataChunkBase
        Implements IPSFDataChunk

        ''' <summary>
        ''' Supplies Id and the text of StorageName; its chunk items fix both data ranges and the
        ''' block list.
        ''' </summary>
        Private ReadOnly _definition As FExtraTableEntry
        Private ReadOnly _storageName As String
        Private ReadOnly _profile As IPackageProfile
        Private ReadOnly _uncompressedDataRange As IDataRange
        ''' <summary>
        ''' Resolved once from the entry's raw flag and the profile; every block gets it, and
        ''' RecompressData reuses it.
        ''' </summary>
        Private ReadOnly _compressionFlag As CompressionFlag

        Public Sub New(ByVal fileInfo As FileInfo, ByVal definition As FExtraTableEntry, _
                       ByVal storageName As String, ByVal profile As IPackageProfile)
            If definition Is Nothing Then Throw New ArgumentNullException("definition")
            If fileInfo Is Nothing Then Throw New ArgumentNullException("fileInfo")

            _definition = definition
            _storageName = storageName
            _profile = profile

            With definition.Chunks.Items
                ' The range runs from the first item's uncompressed offset to the last byte of the
                ' last item. For example, a first item at 0 and a last item at 0x20000 with size
                ' 0x8000 give the range 0 to 0x27FFF.
                _uncompressedDataRange = DataRange.FromOffsets(.First.UncompressedOffset, .Last.UncompressedOffset + .Last.UncompressedSize - 1)
            End With

            _compressionFlag = CompressionFlags.GetCompressionFlag(definition.CompressionFlagUInt32, profile)

            Dim chunks As New List(Of IDataBlock)

            For i = 0 To definition.Chunks.Items.Count - 1
                Dim fullChunkDefinition = definition.Chunks.Items(i)

                ' Each block gets the same file, compression flag and profile, differing only in
                ' its item.
                Dim block = New PSFDataBlock(fileInfo, fullChunkDefinition, _compressionFlag, profile)
                chunks.Add(block)
            Next

            Initalize(chunks)
            ' The disk range starts at the first item's disk offset and spans the summed disk
            ' sizes, which presumes the items sit back to back on disk. For example, an offset of
            ' 0x400 with sizes 0x300 and 0x200 covers 0x400 to 0x8FF.
            InitDiskDataRange(definition.Chunks.Items.First.DiskOffset, definition.Chunks.Items.Sum(Function(x) x.DiskSize))
        End Sub


        Public ReadOnly Property Id As ULong Implements IPSFDataChunk.Id
            Get
                Return _definition.Id
            End Get
        End Property

        Public Overrides ReadOnly Property UncompressedDataRange As IDataRange
            Get
                Return _uncompressedDataRange
            End Get
        End Property

        Public Overrides ReadOnly Property CompressionFlag As CompressionFlag
            Get
                Return _compressionFlag
            End Get
        End Property

        Public Overrides ReadOnly Property StorageName As String
            Get
                ' Built from the entry's Id and Name rather than from the storage name passed to
                ' the constructor.
                Return String.Format("PSF entry {0}: {1}", _definition.Id, _definition.Name)
            End Get
        End Property

        Public Function ReadDataBlock(index As Integer) As Byte() Implements IPSFDataChunk.ReadDataBlock
            ' The index is range-checked by GetDataBlock before the block is touched.
            Return GetDataBlock(index).GetReadData()
        End Function

        Public Sub WriteDataBlock(index As Integer, data As Byte()) Implements IPSFDataChunk.WriteDataBlock
            Dim block = GetDataBlock(index)
            ' Only an exact-size overwrite is allowed. Against a 0x10000-byte block, data of
            ' 0x10000 bytes passes and 0xFFFF bytes throws.
            If data.Length <> block.UncompressedDataRange.Size Then Throw New InvalidOperationException(String.Format("Cannot write {0}B over a PSF datablock with size {1}", data.Length, block.UncompressedDataRange.Size))


            ' A MemoryStream over an existing array writes into that array and cannot grow, so the
            ' data lands directly in the block's write buffer.
            Using temp As New MemoryStream(block.GetWriteData())
                Using writer = New BinaryWriter(temp)
                    writer.Write(data)
                End Using
            End Using
            ' Flags the block so its changed bytes are taken into account when the block is
            ' written out.
            block.IsDirty = True
        End Sub

        Public Overrides Function GetCalculatedLocalDataSize(ByVal profile As IPackageProfile) As Long
            ' The chunk has no header bytes of its own; all of its disk bytes belong to its
            ' blocks.
            Return 0
        End Function

        Public Overrides Sub InsertData(ByVal uncompressedOffset As Long, ByVal size As Integer, ByVal profile As IPackageProfile)
            Throw New NotSupportedException("Cannot insert data into to a PSF Data chunk")
        End Sub

        Public Overrides Sub AppendData(ByVal uncompressedData As Byte(), _
                                        ByVal profile As IPackageProfile)
            Throw New NotSupportedException("Cannot append data to a PSF Data chunk")
        End Sub

        Public Overrides Sub WriteDiskData(ByVal writer As Writers.IUBinaryWriter, ByVal profile As IPackageProfile)
            ' The writer must already be at the chunk's disk offset, and after all blocks are
            ' written it must sit one byte past the chunk's end.
            Validation.ValidateWriterPos(Me.GetType(), writer.Position, DiskDataRange.Offset)

            For i = 0 To DataBlocks.Count - 1
                DataBlocks(i).WriteDiskData(writer, profile)
            Next

            Validation.ValidateWriterPos(Me.GetType(), writer.Position, DiskDataRange.EndOffset + 1)
        End Sub

        Public Overrides Sub RecompressData(ByVal compressionFlag As Compressions.CompressionFlag)
            ' The requested flag is ignored, so blocks are recompressed with the flag resolved
            ' from the entry.
            MyBase.RecompressData(_compressionFlag)
        End Sub

        Protected Overrides Sub ReadData(ByVal reader As Readers.IUBinaryReader, ByVal profile As IPackageProfile)
            'Nothing to do, we instantiated them in the constructor
        End Sub

        Protected Overrides Sub ShiftDefinitionUncompressedOffset(ByVal shiftOffset As Long)
            'Nothing to do
        End Sub

        Protected Overrides Sub ShiftDefinitionDiskOffset(ByVal shiftOffset As Long)
            'Nothing to do
        End Sub

        Private Function GetDataBlock(index As Integer) As IDataBlock
            ' Throws on any index outside the block list, naming the entry's Id.
            If index < 0 OrElse index >= _chainedBlocks.Count Then
                Throw New InvalidOperationException(String.Format("Invalid index {0} for PSF data block {1}", index, _definition.Id))
            End If

            Return _chainedBlocks(index)
        End Function
    End Class
End Namespace
