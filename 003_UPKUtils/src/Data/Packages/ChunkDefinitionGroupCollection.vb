' Turns a grouped compressed-chunk table into one DataChunkGroup per group definition and then
' behaves as a single read-only uncompressed data block that covers the table. ReadData reads the
' group definitions, then a second array of the same type, and gives each group an uncompressed
' start offset by adding up the sizes of the definitions before it. ReadData must run before
' ReadChunks, the size and write methods or ShiftUncompressedOffset, because they all use the
' arrays, groups and ranges it fills. The methods that insert, append or read and write raw bytes
' all throw, so after reading only the uncompressed offset can change.
Namespace Data.Packages
Public Class ChunkDefinitionGroupCollection
    Inherits DiskDataBase
    Implements IChunkDefinitionCollection

    ''' <summary>
    ''' Passed unchanged to each chunk group built in ReadData.
    ''' </summary>
    Private ReadOnly _fileInfo As System.IO.FileInfo
    ''' <summary>
    ''' Forwarded to every group; the CompressionFlag property does not report this value.
    ''' </summary>
    Private ReadOnly _compressionFlag As Compressions.CompressionFlag
    ''' <summary>
    ''' Filled by ReadData in definition order, and each group also receives its index in this list;
    ''' CreateNewChunk always targets the last entry.
    ''' </summary>
    Private ReadOnly _groups As New List(Of Chunks.DataChunkGroup)
    Private _storageName As String
    Private _uncompressedDataRange As IO.IDataRange
    Private _compressedChunkGroupDefinitions As Core.TArray(Of Compressions.FCompressedChunkGroupDefinition)
    ''' <summary>
    ''' Read straight after the first array and written back after it, but no groups are built from
    ''' it.
    ''' </summary>
    Private _psfCompressedChunkGroupDefinitions As Core.TArray(Of Compressions.FCompressedChunkGroupDefinition)

    Public Sub New(fileInfo As System.IO.FileInfo, compressionFlag As Compressions.CompressionFlag)
        _fileInfo = fileInfo
        _compressionFlag = compressionFlag
    End Sub

    Public Overrides ReadOnly Property StorageName As String
        Get
            Return _storageName
        End Get
    End Property

    Public ReadOnly Property UncompressedDataRange As IO.IDataRange Implements IUncompressedData.UncompressedDataRange
        Get
            Return _uncompressedDataRange
        End Get
    End Property

    ''' <summary>
    ''' Always reports None, whatever flag was passed to the constructor.
    ''' </summary>
    Public ReadOnly Property CompressionFlag As Compressions.CompressionFlag Implements IUncompressedData.CompressionFlag
        Get
            Return Compressions.CompressionFlag.None
        End Get
    End Property

    ''' <summary>
    ''' Always false, and setting it throws, so this table can never be marked for rewriting through
    ''' the uncompressed-data path.
    ''' </summary>
    Public Property IsDirty As Boolean Implements IUncompressedData.IsDirty
        Get
            Return False
        End Get
        Set
            Throw New InvalidOperationException("Cannot modify chunk definition group collection using uncompressed writer...")
        End Set
    End Property

    ''' <summary>
    ''' The collection is its own only data block, so offset lookups that land in its range resolve
    ''' to this object.
    ''' </summary>
    Public ReadOnly Property DataBlocks As IEnumerable(Of Blocks.IDataBlock) Implements IUncompressedData.DataBlocks
        Get
            Return New Blocks.IDataBlock() {Me}
        End Get
    End Property

    ''' <summary>
    ''' The disk size is the sum of both arrays' serialized sizes; the leading 0 adds nothing.
    ''' </summary>
    Public Overrides Function GetCalculatedLocalDataSize(profile As PackageProfiles.IPackageProfile) As Long
        Return 0 +
            _compressedChunkGroupDefinitions.GetCalculatedLocalDataSize(profile) +
            _psfCompressedChunkGroupDefinitions.GetCalculatedLocalDataSize(profile)
    End Function

    ''' <summary>
    ''' Writes the arrays in the order ReadData read them, so the written layout matches the one
    ''' read.
    ''' </summary>
    Public Overrides Sub WriteDiskData(writer As IO.Writers.IUBinaryWriter, profile As PackageProfiles.IPackageProfile)
        _compressedChunkGroupDefinitions.Write(writer, profile)
        _psfCompressedChunkGroupDefinitions.Write(writer, profile)
    End Sub

    Public Function InsertData(uncompressedOffset As Long, data() As Byte, maxBlockSize As Long?) As Byte() Implements Blocks.IDataBlock.InsertData
        Throw New InvalidOperationException("Cannot insert data into chunk definition collection")
    End Function

    Public Overrides Function ToString() As String
        Return $"{Me.GetType().Name}: Disk {DiskDataRange}, Uncomp {UncompressedDataRange}"
    End Function

    Public Sub ShiftUncompressedOffset(increment As Integer) Implements IUncompressedData.ShiftUncompressedOffset
        ' Only the offset moves and the size is kept: a range at offset 100 with size 40, shifted
        ' by 8, becomes offset 108 with size 40.
        _uncompressedDataRange = IO.DataRange.FromSize(_uncompressedDataRange.Offset + increment, _uncompressedDataRange.Size)
    End Sub

    Public Sub RecompressData(compressionFlag As Compressions.CompressionFlag) Implements IUncompressedData.RecompressData
    End Sub

    Public Function GetReadData() As Byte() Implements Blocks.IDataBlock.GetReadData
        Throw New InvalidOperationException("Chunk definition collection cannot be read this way")
    End Function

    Public Function GetWriteData() As Byte() Implements Blocks.IDataBlock.GetWriteData
        Throw New InvalidOperationException("Chunk definition collection cannot be written this way")
    End Function

    Public Sub InsertData(uncompressedOffset As Long, size As Integer, profile As PackageProfiles.IPackageProfile) Implements IUncompressedData.InsertData
        Throw New InvalidOperationException("Cannot insert data into chunk definition collection")
    End Sub

    Public Sub AppendData(uncompressedData() As Byte, profile As PackageProfiles.IPackageProfile) Implements IUncompressedData.AppendData
        Throw New InvalidOperationException("Cannot append data to chunk definition collection")
    End Sub

    ''' <summary>
    ''' Each group reads its own chunks from the shared reader, and the groups themselves are then
    ''' returned as the chunk list.
    ''' </summary>
    Public Function ReadChunks(reader As IO.Readers.IUBinaryReader, profile As PackageProfiles.IPackageProfile) As IEnumerable(Of Chunks.IDataChunk) Implements IChunkDefinitionCollection.ReadChunks
        For Each group In _groups
            group.ReadChunks(reader, profile)
        Next

        Return _groups
    End Function

    ''' <summary>
    ''' New data always goes to the last group, which requires at least one group; this method
    ''' returns Nothing and does not call addChunk.
    ''' </summary>
    Public Function CreateNewChunk(uncompressedData() As Byte, profile As PackageProfiles.IPackageProfile, addChunk As Action(Of Chunks.IDataChunk)) As Chunks.IDataChunk _
        Implements IChunkDefinitionCollection.CreateNewChunk
        _groups.Last.CreateNewChunk(uncompressedData, profile)
        Return Nothing
    End Function

    Public Sub ClearCache() Implements IUncompressedData.ClearCache
    End Sub

    Protected Overrides Sub ReadData(reader As IO.Readers.IUBinaryReader, profile As PackageProfiles.IPackageProfile)
        ' Both the disk range and the uncompressed range start at this position.
        Dim startPosition = reader.Position

        _compressedChunkGroupDefinitions = New Core.TArray(Of Compressions.FCompressedChunkGroupDefinition)
        _compressedChunkGroupDefinitions.Read(reader, profile)

        ' The first group starts right after the array's count data. With a start of 1000, a
        ' CountDataSize of 4 and definitions of 16 bytes each, the groups start at 1004, 1020,
        ' 1036 and so on.
        Dim groupUncompressedStartOffset = startPosition + _compressedChunkGroupDefinitions.CountDataSize

        For i As Integer = 0 To _compressedChunkGroupDefinitions.Count - 1
            Dim groupChainDef As Compressions.FCompressedChunkGroupDefinition = _compressedChunkGroupDefinitions.Items(i)

            Dim chunkGroup As New Chunks.DataChunkGroup(groupChainDef, groupUncompressedStartOffset, i, _fileInfo, _compressionFlag, profile)
            _groups.Add(chunkGroup)

            groupUncompressedStartOffset += groupChainDef.GetCalculatedLocalDataSize(profile)
        Next

        _psfCompressedChunkGroupDefinitions = New Core.TArray(Of Compressions.FCompressedChunkGroupDefinition)
        _psfCompressedChunkGroupDefinitions.Read(reader, profile)

        ' The disk range spans both arrays, using the same sum that GetCalculatedLocalDataSize
        ' returns.
        InitDiskDataRange(startPosition, GetCalculatedLocalDataSize(profile))

        ' The uncompressed range starts at the same position, but its size is the sum of the two
        ' arrays' CountDataSize values, not the full calculated disk size.
        _uncompressedDataRange = IO.DataRange.FromSize(
            startPosition,
            _compressedChunkGroupDefinitions.CountDataSize + _psfCompressedChunkGroupDefinitions.CountDataSize)

        ' Shown by StorageName, including the group count.
        _storageName = $"Compressed chunk definitions ({_compressedChunkGroupDefinitions.Count} groups)"
    End Sub
End Class
End Namespace
