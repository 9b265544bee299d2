' Stores a package body that is split into compressed chunks described by a chunk definition
' table. ReadData picks a grouped or flat definition collection from the profile, reads the table,
' asks it for the chunks, and passes the table, the chunks and, when it ends before the first
' chunk, a block for the summary data to the base Initialize, which orders and chains them.
' AppendData either grows the last chunk, asks the collection for a new chunk, or, when other
' blocks follow the last chunk on disk, hands off to the base re-append path. New chunks come back
' through the AddNewChunk callback, which adds them to both the chunk list and the block chain.
Imports UPK.Utils.Data.Chunks

Namespace Data.Packages
Public Class CompressedPackageStorage
    Inherits PackageStorageBase

    Private ReadOnly _compressionFlag As Compressions.CompressionFlag

    Private _compressedChunkDefinitionCollection As IChunkDefinitionCollection
    Private _chunks As New List(Of IDataChunk)
    Private _summaryPackageData As UPK.Utils.Packages.Info.IPackageDataInfo

    Public Sub New(fileInfo As System.IO.FileInfo, endianness As IO.Endianness, compressionFlag As Compressions.CompressionFlag, summaryPackageData As UPK.Utils.Packages.Info.IPackageDataInfo)
        MyBase.New(fileInfo, endianness)
        ' Required because ReadData compares the summary's range with the first chunk's range.
        If summaryPackageData Is Nothing Then Throw New ArgumentNullException(NameOf(summaryPackageData))

        _compressionFlag = compressionFlag
        _summaryPackageData = summaryPackageData
    End Sub

    Public ReadOnly Property ChunkDefinitionCollection As IUncompressedData
        Get
            Return _compressedChunkDefinitionCollection
        End Get
    End Property

    Public Overrides Function GetCalculatedLocalDataSize(profile As PackageProfiles.IPackageProfile) As Long
        Return _compressedChunkDefinitionCollection.GetCalculatedLocalDataSize(profile)
    End Function

    Public Overrides Sub AppendData(uncompressedData() As Byte, profile As PackageProfiles.IPackageProfile, enableNewChunk As Boolean)
        ' Requires at least one chunk, so ReadData must have run first.
        Dim lastChunk = _chunks.Last

        ' The last chunk is the tail of the storage only when the last block in the chain starts
        ' at the same disk offset; otherwise other blocks come after it and the base re-append
        ' path is used.
        If UncompressedDataBlocks.Last.DiskDataRange.Offset = lastChunk.DiskDataRange.Offset Then
            If lastChunk.CompressionFlag <> Compressions.CompressionFlag.None Then
                Dim realDataLen = uncompressedData.Length
                Dim newDataLen = 0

                ' With enableNewChunk, the room left is the largest chunk size minus the last
                ' chunk's size: with a largest size of 131072 and a last chunk of 100000, there
                ' are 31072 bytes of room. Without it, the room is the last chunk's size plus the
                ' data length, so the data always fits.
                If enableNewChunk Then
                    newDataLen = CInt(GetMaxChunkUncompressedSize() - lastChunk.UncompressedDataRange.Size)
                Else
                    newDataLen = CInt(lastChunk.UncompressedDataRange.Size + uncompressedData.Length)
                End If

                ' Only data that fits completely is appended to the last chunk; otherwise all of
                ' it goes to one new chunk without being split.
                If newDataLen >= realDataLen Then
                    Dim newData = uncompressedData.Take(newDataLen).ToArray
                    lastChunk.AppendData(newData, profile)

                    uncompressedData = uncompressedData.Skip(newDataLen).ToArray
                Else
                    CreateNewChunk(uncompressedData, profile)
                End If
            Else
                ' A last chunk whose flag is None is never grown; the data always goes to a new
                ' chunk.
                CreateNewChunk(uncompressedData, profile)
            End If
        Else
            AppendDataAfterUncompressedBlock(lastChunk, uncompressedData, profile, enableNewChunk)
        End If
        ' The block chain may have changed, so the IO factory is rebuilt over the current blocks.
        ReloadBlocks()
    End Sub

    Public Overrides Sub PrintLayout()
        For Each chunk In _chunks
        Next
    End Sub

    Protected Overrides Sub ReadData(reader As IO.Readers.IUBinaryReader, profile As PackageProfiles.IPackageProfile)
        Dim uncompressedData As New List(Of IUncompressedData)

        ' The profile decides whether the definition table is grouped or flat.
        If profile.FCompressedChunkDefinition.HasGroups Then
            _compressedChunkDefinitionCollection = New ChunkDefinitionGroupCollection(_fileInfo, _compressionFlag)
        Else
            _compressedChunkDefinitionCollection = New ChunkDefinitionCollection(_fileInfo, _compressionFlag)
        End If
        _compressedChunkDefinitionCollection.Read(reader, profile)
        uncompressedData.Add(_compressedChunkDefinitionCollection)

        ' This runs after the table is read because the collection builds its chunks from the
        ' definitions it has just read.
        Dim chunks = _compressedChunkDefinitionCollection.ReadChunks(reader, profile)

        _chunks.AddRange(chunks)
        uncompressedData.AddRange(_chunks)

        Dim firstChunkStartOffset = _chunks.First.UncompressedDataRange.Offset
        ' The summary data gets its own block only when its uncompressed range ends before the
        ' first chunk starts.
        If _summaryPackageData.UncompressedDataRange.EndOffset < _chunks.First.UncompressedDataRange.Offset Then
            Dim block = DataBlockFactory.CreateUncompressedDataBlock(_fileInfo, _summaryPackageData, profile)

            uncompressedData.Add(block)
        End If

        ' The base fills gaps, chains the blocks, orders them by disk offset and builds the IO
        ' factory.
        Initialize(uncompressedData, profile, _compressionFlag)
    End Sub

    Protected Overrides Sub WriteData(writer As IO.Writers.IUBinaryWriter, profile As PackageProfiles.IPackageProfile)
        ' This override writes only the definition table.
        _compressedChunkDefinitionCollection.Write(writer, profile)
    End Sub

    Private Function GetMaxChunkUncompressedSize() As Integer
        ' Only chunks whose flag is not None are counted, and the largest uncompressed size among
        ' them is used as the chunk size limit.
        Dim uncompressedChunks() = _chunks.Where(Function(x) x.CompressionFlag <> Compressions.CompressionFlag.None).ToArray()
        Return CInt(uncompressedChunks.Max(Function(x) x.UncompressedDataRange.Size))
    End Function

    Private Sub CreateNewChunk(uncompressedData() As Byte, profile As PackageProfiles.IPackageProfile)
        _compressedChunkDefinitionCollection.CreateNewChunk(uncompressedData, profile, AddressOf AddNewChunk)
    End Sub

    ''' <summary>
    ''' Callback given to the collection: it adds a new chunk to the chunk list and links it after
    ''' the current last block.
    ''' </summary>
    Private Sub AddNewChunk(newChunk As IDataChunk)
        _chunks.Add(newChunk)
        AppendBlocks(newChunk)
    End Sub
End Class
End Namespace
