' Holds the table of compressed-chunk definitions and is itself a span of disk data whose size is
' the table's serialized size. The table is either read from the reader at its current position or
' given to the constructor. ReadChunks then turns each definition into a chunk object,
' uncompressed or compressed. CreateNewChunk places a new chunk right after the last defined one
' and grows the table. Because the table reports itself as its only data block, it is written
' through the same path as chunk data. Byte-level reads, writes and inserts on it throw.
Imports System.IO
Imports UPK.Utils.Compressions
Imports UPK.Utils.Data.Blocks
Imports UPK.Utils.Data.Chunks
Imports UPK.Utils.IO
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.PackageProfiles
Imports UPK.Utils.Core

Namespace Data.Packages
    Public Class ChunkDefinitionCollection : Inherits DiskDataBase : Implements IChunkDefinitionCollection

        ''' <summary>
        ''' Passed to every chunk the collection creates, so they read from the same package file.
        ''' </summary>
        Private ReadOnly _fileInfo As FileInfo
        ''' <summary>
        ''' Given to compressed chunks this collection creates, while the collection itself reports
        ''' no compression.
        ''' </summary>
        Private ReadOnly _compressionFlag As CompressionFlag
        ''' <summary>
        ''' Set only by the full constructor; when present it prefixes every chunk storage name with
        ''' its group.
        ''' </summary>
        Private ReadOnly _groupIndex As Integer?
        Private _storageName As String
        Private _uncompressedDataRange As IDataRange
        ''' <summary>
        ''' Filled either by the full constructor or by ReadData. Members that use it assume one of
        ''' the two has already run.
        ''' </summary>
        Private _compressedChunkDefinitions As TArray(Of FCompressedChunkDefinition)

        Public Sub New(ByVal fileInfo As FileInfo, ByVal compressionFlag As CompressionFlag)
            ' Sets only the file and flag; the table itself is read later through ReadData.
            Me._fileInfo = fileInfo
            Me._compressionFlag = compressionFlag

        End Sub

        Public Sub New(ByVal compressedChunkDefinitions As TArray(Of FCompressedChunkDefinition), _
                       ByVal diskOffset As Long, _
                       ByVal groupIndex As Integer, _
                       ByVal fileInfo As FileInfo, _
                       ByVal compressionFlag As CompressionFlag, ByVal profile As IPackageProfile)
            Me.New(fileInfo, compressionFlag)
            If compressedChunkDefinitions Is Nothing Then Throw New ArgumentNullException("compressedChunkDefinitions")

            _compressedChunkDefinitions = compressedChunkDefinitions
            _groupIndex = groupIndex

            ' No uncompressed bytes are counted here; ReadData instead sizes this range from the
            ' table's count data.
            _uncompressedDataRange = DataRange.FromSize(diskOffset, 0)

            ' The disk range starts at diskOffset and spans the table's serialized size under this
            ' profile.
            Initialize(_compressedChunkDefinitions, diskOffset, profile)
        End Sub


        Public Overrides ReadOnly Property StorageName As String
            Get
                Return _storageName
            End Get
        End Property

        Public ReadOnly Property UncompressedDataRange As IDataRange Implements IChunkDefinitionCollection.UncompressedDataRange
            Get
                Return _uncompressedDataRange
            End Get

        End Property

        Public ReadOnly Property CompressionFlag As CompressionFlag Implements IChunkDefinitionCollection.CompressionFlag
            Get
                ' The table is always stored uncompressed.
                Return CompressionFlag.None
            End Get
        End Property

        Public Property IsDirty As Boolean Implements IChunkDefinitionCollection.IsDirty
            Get
                ' Never reported as changed; the table is written in full by WriteDiskData.
                Return False
            End Get

            Set(value As Boolean)
                Throw New InvalidOperationException("Cannot modify chunk definition collection using uncompressed writer...")
            End Set
        End Property

        Public ReadOnly Property DataBlocks As IEnumerable(Of IDataBlock) Implements IChunkDefinitionCollection.DataBlocks
            Get
                ' The collection stands in as its own single data block.
                Return {Me}
            End Get

        End Property

        Public Overrides Function GetCalculatedLocalDataSize(ByVal profile As IPackageProfile) As Long
            ' The size is the table's serialized size, which grows with each definition added.
            Return _compressedChunkDefinitions.GetCalculatedLocalDataSize(profile)
        End Function

        Public Overrides Sub WriteDiskData(ByVal writer As IUBinaryWriter, ByVal profile As IPackageProfile)
            _compressedChunkDefinitions.Write(writer, profile)
        End Sub

        Public Function ReadChunks(ByVal reader As IUBinaryReader, ByVal profile As IPackageProfile) As IEnumerable(Of IDataChunk) Implements IChunkDefinitionCollection.ReadChunks
            Dim chunks As New List(Of IDataChunk)
            ' Remembered so the reader can be put back after compressed chunks seek to their own
            ' offsets.
            Dim startOffset = reader.Position

            For i = 0 To _compressedChunkDefinitions.Items.Count - 1
                Dim chunkDefinition = _compressedChunkDefinitions.Items(i)
                ' The loop index becomes the chunk number in the storage name, so names follow
                ' table order.
                chunks.Add(ReadChunk(reader, profile, chunkDefinition, i))
            Next

            'Reader list might be used to initiate a progressive read of the data
            'So reset the reader to it's original position for safety
            reader.Seek(startOffset, SeekOrigin.Begin)
            Return chunks
        End Function

        Public Function InsertData(ByVal uncompressedOffset As Long, _
                                   ByVal data As Byte(), _
                                   ByVal maxBlockSize As System.Nullable(Of Long)) As Byte() Implements IChunkDefinitionCollection.InsertData
            Throw New InvalidOperationException("Cannot insert data into chunk definition collection")
        End Function

        Public Overrides Function ToString() As String
            Return String.Format("{0}: Disk {1}, Uncomp {2}", Me.GetType.Name, DiskDataRange, UncompressedDataRange)
        End Function

        Public Sub ShiftUncompressedOffset(ByVal increment As Integer) Implements IChunkDefinitionCollection.ShiftUncompressedOffset
            _uncompressedDataRange = DataRange.FromSize(_uncompressedDataRange.Offset + increment, _uncompressedDataRange.Size)
        End Sub

        Public Sub RecompressData(ByVal compressionFlag As CompressionFlag) Implements IChunkDefinitionCollection.RecompressData
            ' Nothing to do for definitions
        End Sub

        Public Function GetReadData() As Byte() Implements IChunkDefinitionCollection.GetReadData
            Throw New InvalidOperationException("Chunk definition collection cannot be read this way")
        End Function

        Public Function GetWriteData() As Byte() Implements IChunkDefinitionCollection.GetWriteData
            Throw New InvalidOperationException("Chunk definition collection cannot be written this way")
        End Function

        Public Sub InsertData(ByVal uncompressedOffset As Long, ByVal size As Integer, ByVal profile As IPackageProfile) Implements IUncompressedData.InsertData
            Throw New InvalidOperationException("Cannot insert data into chunk definition collection")
        End Sub

        Public Sub AppendData(ByVal uncompressedData As Byte(), _
                              ByVal profile As IPackageProfile) Implements IChunkDefinitionCollection.AppendData
            Throw New InvalidOperationException("Cannot append data to chunk definition collection")
        End Sub

        Public Function CreateNewChunk(ByVal uncompressedData As Byte(), ByVal profile As IPackageProfile, ByVal addChunk As Action(Of IDataChunk)) As IDataChunk Implements IChunkDefinitionCollection.CreateNewChunk
            ' First define the header
            Dim cchunk = CompressedChunk.Create(uncompressedData, profile, CompressionFlag.None)
            ' Requires at least one existing definition; Last throws on an empty table.
            Dim lastChunk = _compressedChunkDefinitions.Items.Last()
            Dim uncompressedOffset = lastChunk.UncompressedDataRange.EndOffset + 1
            ' New data goes directly after the last chunk in both address spaces. For example, a
            ' last chunk on disk at 0x5000 with size 0x800 ends at 0x57FF, so the new chunk starts
            ' at 0x5800.
            Dim diskOffset = lastChunk.DiskDataRange.EndOffset + 1
            Dim definition = FCompressedChunkDefinition.Create(uncompressedOffset, cchunk.UncompressedSize, _
                                                               diskOffset, cchunk.GetCompressedSize(profile), profile)
            ' Then instantiate
            Dim storageName = GetNewChunkStorageName()
            ' Built from the already compressed blocks and header, so nothing is read from the
            ' file.
            Dim newChunk = New PackageCompressedDataChunk(_fileInfo, definition, cchunk.Header, _compressionFlag, _
                                                      storageName, cchunk.CompressedDataBlocks, profile)


            ' Register and add to list of disk chunks
            addChunk(newChunk)
            ' Growing the table goes through UpdateDiskSize, which shifts every chained span after
            ' the table by the added definition size.
            AddDefinition(definition, profile)
            Return newChunk
        End Function


        Public Sub ClearCache() Implements IChunkDefinitionCollection.ClearCache
            'Nothing to do
        End Sub

        Protected Overrides Sub ReadData(ByVal reader As IUBinaryReader, ByVal profile As IPackageProfile)
            ' The table's disk and uncompressed ranges both start where the reader stands.
            Dim startOffset = reader.Position

            _compressedChunkDefinitions = New TArray(Of FCompressedChunkDefinition)
            _compressedChunkDefinitions.Read(reader, profile)

            _uncompressedDataRange = DataRange.FromSize(startOffset, _compressedChunkDefinitions.CountDataSize)
            Initialize(_compressedChunkDefinitions, startOffset, profile)
        End Sub

        Protected Overrides Sub OnShiftDiskOffset(ByVal shiftOffset As Long)
            ' The table's position is fixed, so any chain shift that reaches it throws.
            Throw New InvalidOperationException("Chunk definition collection cannot be shifted")
        End Sub

        Private Sub Initialize(ByVal value As TArray(Of FCompressedChunkDefinition), ByVal diskOffset As Long, ByVal profile As IPackageProfile)
            ' The disk size comes from the stored table; a second call throws because
            ' InitDiskDataRange allows only one initialization.
            InitDiskDataRange(diskOffset, _compressedChunkDefinitions.GetCalculatedLocalDataSize(profile))
            _storageName = String.Format("Compressed chunks definitions ({0} chunks)", _compressedChunkDefinitions.Count)
        End Sub

        Private Function GetNewChunkStorageName() As String
            ' Taken before the definition is added, so with three existing chunks the new one
            ' becomes Compressed chunk 3.
            Dim chunkIndex = _compressedChunkDefinitions.Count()
            Return GetChunkStorageName("Compressed", chunkIndex)
        End Function

        Private Sub AddDefinition(ByVal definition As FCompressedChunkDefinition, ByVal profile As IPackageProfile)
            _compressedChunkDefinitions.AddItem(definition)
            ' The table's new size pushes later disk spans back by the size difference.
            UpdateDiskSize(_compressedChunkDefinitions.GetCalculatedLocalDataSize(profile))
        End Sub

        Private Function ReadChunk(ByVal reader As IUBinaryReader, ByVal profile As IPackageProfile, ByVal definition As FCompressedChunkDefinition, ByVal chunkIndex As Integer) As IDataChunk
            Dim chunk As IDataChunk

            ' Uncompressed chunks build their blocks in their constructor and need no reading.
            ' Compressed chunks must read their data from their own disk offset.
            If definition.IsUncompressed Then
                Dim storageName = GetChunkStorageName("Uncompressed", chunkIndex)
                chunk = New PackageUncompressedDataChunk(_fileInfo, definition, storageName, profile)
            Else
                Dim storageName = GetChunkStorageName("Compressed", chunkIndex)
                Dim compressedChunk = New PackageCompressedDataChunk(_fileInfo, definition, _compressionFlag, storageName, profile)

                reader.Seek(definition.DiskDataRange.Offset, SeekOrigin.Begin)
                compressedChunk.Read(reader, profile)

                chunk = compressedChunk
            End If

            Return chunk
        End Function

        Private Function GetChunkStorageName(ByVal chunkType As String, ByVal chunkIndex As Integer) As String
            If _groupIndex IsNot Nothing Then
                ' For example, group 2 and chunk 0 give "Group 2 Compressed chunk 0"; without a
                ' group the name is "Compressed chunk 0".
                Return String.Format("Group {0} {1} chunk {2}", _groupIndex.Value, chunkType, chunkIndex)
            Else
                Return String.Format("{0} chunk {1}", chunkType, chunkIndex)
            End If
        End Function

    End Class
End Namespace
