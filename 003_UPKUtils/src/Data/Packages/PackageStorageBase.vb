' Base for package storages: it keeps a list of uncompressed data blocks ordered and chained by
' disk offset, plus one binary IO factory built over all their inner data blocks. Subclasses call
' Initialize once their blocks are known, and every change to the list must be followed by
' ReloadBlocks so the factory sees the current block set. Uncompressed offsets are used for lookup
' and insertion, while disk offsets are used for ordering, writing, removal and detecting the last
' block. AppendDataAfterUncompressedBlock and RemoveBlocks let a subclass strip the blocks that
' follow a chunk on disk and feed their bytes back through its own AppendData.
Imports UPK.Utils.Data.Blocks
Imports UPK.Utils.IO

Namespace Data.Packages
Public MustInherit Class PackageStorageBase
    Inherits FileDataBase
    Implements IPackageStorage

    Protected ReadOnly _fileInfo As System.IO.FileInfo
    Private ReadOnly _endianness As IO.Endianness
    ''' <summary>
    ''' Sorted by disk offset in Initialize; AppendBlocks adds to the end and RemoveBlocks removes
    ''' from it.
    ''' </summary>
    Private ReadOnly _uncompressedDataBlock As New List(Of IUncompressedData)

    Private _compressionFlag As Compressions.CompressionFlag
    ''' <summary>
    ''' Created on the first ReloadBlocks and reused after that; RemoveBlocks needs it to exist
    ''' already.
    ''' </summary>
    Private _binaryIOFactory As IO.IBinaryIOFactory

    Public MustOverride Sub AppendData(uncompressedData() As Byte, profile As PackageProfiles.IPackageProfile, enableNewChunk As Boolean) Implements IPackageStorage.AppendData

    Public Sub New(fileInfo As System.IO.FileInfo, endianness As IO.Endianness)
        _fileInfo = fileInfo
        _endianness = endianness
    End Sub

    Public ReadOnly Property UncompressedDataBlocks As IEnumerable(Of IUncompressedData) Implements IPackageStorage.UncompressedDataBlocks
        Get
            Return _uncompressedDataBlock
        End Get
    End Property

    Public ReadOnly Property UncompressedDataEndOffset As Long Implements IPackageStorage.UncompressedDataEndOffset
        Get
            ' Uses the highest end offset of any block and throws if the list is empty.
            Return UncompressedDataBlocks.Max(Function(x) x.UncompressedDataRange.EndOffset)
        End Get
    End Property

    Public ReadOnly Property CompressionFlag As Compressions.CompressionFlag Implements IPackageStorage.CompressionFlag
        Get
            Return _compressionFlag
        End Get
    End Property

    Public ReadOnly Property BinaryIOFactory As IBinaryIOFactory Implements IPackageStorage.BinaryIOFactory
        Get
            Return _binaryIOFactory
        End Get
    End Property

    Public Overridable Function GetStorageName(uncompressedOffset As Long) As String Implements IPackageStorage.GetStorageName
        ' Finds the first outer block containing the offset, then prefers the name of the inner
        ' data block that contains it, falling back to the outer block's name.
        Dim block = _uncompressedDataBlock.FirstOrDefault(Function(x) x.UncompressedDataRange.Contains(uncompressedOffset))
        If block Is Nothing Then Throw New InvalidOperationException($"Offset {uncompressedOffset} outside package storage data range")

        Dim dataBlock As IDataBlock = block.DataBlocks.FirstOrDefault(Function(x) x.UncompressedDataRange.Contains(uncompressedOffset))
        If dataBlock Is Nothing Then
            Return block.StorageName
        End If
        Return dataBlock.StorageName
    End Function

    Public Sub RecompressDirtyBlocks(compressionFlag As Compressions.CompressionFlag) Implements IPackageStorage.RecompressDirtyBlocks
        For Each dataBlock In _uncompressedDataBlock
            dataBlock.RecompressData(compressionFlag)
        Next
    End Sub

    Public Sub InsertData(uncompressedOffset As Long, size As Integer, profile As PackageProfiles.IPackageProfile) Implements IPackageStorage.InsertData
        ' A block containing the offset grows in place, and blocks starting after it shift by
        ' size. Inserting 16 bytes at 500 into blocks at 0-499, 500-999 and 1000 onward grows the
        ' second block and moves the third to 1016.
        For i As Integer = 0 To UncompressedDataBlocks.Count - 1
            Dim dataBlock = UncompressedDataBlocks(i)
            If dataBlock.UncompressedDataRange.Contains(uncompressedOffset) Then
                dataBlock.InsertData(uncompressedOffset, size, profile)
            ElseIf dataBlock.UncompressedDataRange.Offset > uncompressedOffset Then
                dataBlock.ShiftUncompressedOffset(size)
            End If
        Next
        ReloadBlocks()
    End Sub

    Public Overridable Sub PrintLayout() Implements IPackageStorage.PrintLayout
        For Each dataBlock In _uncompressedDataBlock
        Next
    End Sub

    Public Sub WriteDiskData(writer As Writers.IUBinaryWriter, profile As PackageProfiles.IPackageProfile) Implements IPackageStorage.WriteDiskData
        For i As Integer = 0 To _uncompressedDataBlock.Count - 1
            Dim dataBlock = _uncompressedDataBlock(i)

            ' The writer must be exactly at each block's disk offset before writing and one past
            ' its inclusive end offset afterwards, so the blocks must be contiguous on disk. A
            ' block at 200-299 must leave the writer at 300.
            Validation.ValidateWriterPos(Me.GetType, writer.Position, dataBlock.DiskDataRange.Offset)

            dataBlock.WriteDiskData(writer, profile)
            Validation.ValidateWriterPos(Me.GetType, writer.Position, dataBlock.DiskDataRange.EndOffset + 1)
        Next
    End Sub

    ''' <summary>
    ''' Every block starting after the last chunk's disk end is removed, its uncompressed bytes are
    ''' gathered in disk order, and that data is appended before the new data. With those blocks
    ''' removed, the chunk is the last block when the subclass AppendData runs again.
    ''' </summary>
    Protected Sub AppendDataAfterUncompressedBlock(lastChunk As Data.Chunks.IDataChunk, uncompressedData() As Byte, profile As PackageProfiles.IPackageProfile, enableNewChunk As Boolean)
        Dim mergeData() As Byte = {}

        For Each block As IUncompressedData In RemoveBlocks(lastChunk.DiskDataRange.EndOffset + 1)
            For Each dataBlock As IDataBlock In block.DataBlocks
                Using r As New IO.Readers.DataBlockReader(dataBlock)
                    ' Each inner data block is read in full through a reader over that block
                    ' alone.
                    Dim dataBlockData = r.ReadBytes(CInt(dataBlock.UncompressedDataRange.Size))
                    mergeData = mergeData.Concat(dataBlockData).ToArray()
                End Using
            Next
        Next

        AppendData(mergeData, profile, enableNewChunk)
        AppendData(uncompressedData, profile, enableNewChunk)
    End Sub

    Protected Function RemoveBlocks(diskStartOffset As Long) As IEnumerable(Of IUncompressedData)
        Dim removedBlocks As New List(Of IUncompressedData)

        ' Walks backwards so that RemoveAt does not shift entries still to be checked, and unlinks
        ' the predecessor from the chain before each removal.
        For i As Integer = _uncompressedDataBlock.Count - 1 To 0 Step -1
            Dim block = _uncompressedDataBlock(i)

            If block.DiskDataRange.Offset >= diskStartOffset Then
                removedBlocks.Add(block)

                If i > 0 Then
                    _uncompressedDataBlock(i - 1).UnassignNextBlock()
                End If
                _uncompressedDataBlock.RemoveAt(i)
            End If
        Next

        _binaryIOFactory.ReloadBlocks(_uncompressedDataBlock.SelectMany(Function(x) x.DataBlocks).ToArray)

        ' Blocks are collected in reverse, so they are sorted back into ascending disk order for
        ' the caller.
        Return removedBlocks.OrderBy(Function(x) x.DiskDataRange.Offset).ToArray
    End Function

    Protected Sub Initialize(uncompData As IEnumerable(Of IUncompressedData), profile As PackageProfiles.IPackageProfile, compressionFlag As Compressions.CompressionFlag)
        _compressionFlag = compressionFlag

        Dim allBlocks As New List(Of IUncompressedData)
        ' The given blocks go through the factory's gap-filling step before they are chained and
        ' sorted.
        allBlocks.AddRange(DataBlockFactory.FillMissingUncompressedData(_fileInfo, profile, uncompData))

        DiskDataBase.ChainBlocks(allBlocks)

        _uncompressedDataBlock.Clear()
        _uncompressedDataBlock.AddRange(allBlocks.OrderBy(Function(x) x.DiskDataRange.Offset))

        ReloadBlocks()
    End Sub

    Protected Sub ReloadBlocks()
        Dim dataBlocks() = _uncompressedDataBlock.SelectMany(Function(x) x.DataBlocks).ToArray()
        If _binaryIOFactory Is Nothing Then
            _binaryIOFactory = New IO.BinaryIOFactory(dataBlocks, _endianness)
        Else
            _binaryIOFactory.ReloadBlocks(dataBlocks)
        End If
    End Sub

    Protected Sub AppendBlocks(uncompressedData As IUncompressedData)
        ' The current last block is linked to the new one before it is added, so the list must not
        ' be empty; the IO factory is not reloaded here.
        _uncompressedDataBlock.Last.AssignNextBlock(uncompressedData)
        _uncompressedDataBlock.Add(uncompressedData)
    End Sub

    Public Sub ClearCache() Implements IPackageStorage.ClearCache
        _uncompressedDataBlock.ForEach(Sub(x) x.ClearCache())
    End Sub
End Class
End Namespace
