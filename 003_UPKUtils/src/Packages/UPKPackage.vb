' Opens a package file on disk and builds an in-memory model of its header: the identity and
' profile, the file summary, the extra data, and the name, import and export tables. ReadId only
' loads the identity and profile. ReadHeader must run before the table, storage and writer
' members, because they depend on the storage, reader/writer factory and header blocks it creates.
' Storage is chosen by how the file is compressed, and its factory maps uncompressed offsets onto
' the file. Edits change the in-memory tables, then rewrite the summary fields, insert bytes
' through the storage and shift the tracked block ranges so later offsets stay consistent.
Imports System.IO
Imports UPK.Utils.Compressions
Imports UPK.Utils.Core
Imports UPK.Utils.Data.Packages
Imports UPK.Utils.Data.PSF
Imports UPK.Utils.GameProfiles
Imports UPK.Utils.IO
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.PackageProfiles
Imports UPK.Utils.Packages.Info

Namespace Packages

Public Class UPKPackage
    ''' <summary>
    ''' Tracks one header table by its key and start offset. DataRange stays Nothing until SetSize
    ''' or a direct assignment gives the block a measured size.
    ''' </summary>
    Private Class DataBlock

        Public Sub New(key As DataBlockKeys, offset As Long)
            _Key = key
            _Offset = offset
        End Sub

        ''' <summary>
        ''' Moves the start and rebuilds the range with its size kept, e.g. offset 100, size 40,
        ''' shift 8 gives offset 108, size 40. DataRange must already be set because its Size is
        ''' read.
        ''' </summary>
        Public Sub ShiftOffsets(sizeDiff As Long)
            _Offset += sizeDiff
            DataRange = DataRange.FromSize(Offset, DataRange.Size)
        End Sub

        ''' <summary>
        ''' Anchors the new range at the current start offset, so only the end changes.
        ''' </summary>
        Public Sub SetSize(size As Long)
            DataRange = DataRange.FromSize(Offset, size)
        End Sub

        Public ReadOnly Property Key As DataBlockKeys
        Public ReadOnly Property Offset As Long
        Public Property DataRange As DataRange

        ''' <summary>
        ''' Falls back to the bare start offset while the block has not been measured.
        ''' </summary>
        Public Overrides Function ToString() As String
            If DataRange Is Nothing Then
                Return $"{Key}: {Offset}"
            End If
            Return $"{Key}: {DataRange}"
        End Function
    End Class

    Private ReadOnly _fileInfo As FileInfo
    Private ReadOnly _packageFolder As IPackageFolder
    Private ReadOnly _relativePathFileName As String
    Private ReadOnly _relativePathFileNameLowerCase As String
    Private _profile As IPackageProfile
    Private _packageId As PackageId
    Private _packageStorage As IPackageStorage
    Private _psfStorage As IPSFStorage
    ''' <summary>
    ''' Created up front so CompressionFlag can read the summary's flag before any storage exists.
    ''' </summary>
    Private _summary As FPackageFileSummary = New FPackageFileSummary()
    ''' <summary>
    ''' Holds only the blocks that GetSortedHeaderBlocks found present, keyed by table and added in
    ''' ascending offset order.
    ''' </summary>
    Private _headerDataBlocks As IReadOnlyDictionary(Of DataBlockKeys, DataBlock)
    Private _binaryIOFactory As IBinaryIOFactory
    ''' <summary>
    ''' Position just past the summary, and past the chunk table for chunk-compressed files; extra
    ''' data is read from and written back to this offset.
    ''' </summary>
    Private _afterSummaryOffset As Long
    Private _extraData As FPackageFileExtraData
    Private _names As IEnumerable(Of FNameEntry)
    Private _objectImports As IEnumerable(Of FObjectImport)
    Private _objectExports As IEnumerable(Of FObjectExport)
    Private _dependsTableSize As Integer
    ''' <summary>
    ''' Stays Null unless at least one export has serialized data with positive offset and size.
    ''' </summary>
    Private _objectsDataRange As IDataRange = DataRange.Null()
    ''' <summary>
    ''' Labeled ranges in file order: the summary first, then the header blocks.
    ''' </summary>
    Private ReadOnly _packageData As List(Of IPackageDataInfo) = New List(Of IPackageDataInfo)()

    Private Sub New(fileInfo As FileInfo, packageFolder As IPackageFolder)
        If fileInfo Is Nothing Then Throw New ArgumentNullException(NameOf(fileInfo))
        If packageFolder Is Nothing Then Throw New ArgumentNullException(NameOf(packageFolder))
        _fileInfo = fileInfo
        _packageFolder = packageFolder
        ' The kept path begins where the root path text first occurs, so it includes the root
        ' itself, e.g. full name "D:\G\Pkg\Maps\A.upk" with root "Pkg" gives "Pkg\Maps\A.upk". If
        ' the root text is absent, IndexOf returns -1 and Substring throws.
        Dim rootIndex = fileInfo.FullName.IndexOf(packageFolder.RootPath)
        _relativePathFileName = fileInfo.FullName.Substring(rootIndex)
        _relativePathFileNameLowerCase = _relativePathFileName.ToLower()
    End Sub

    Public ReadOnly Property Id As PackageId
        Get
            Return _packageId
        End Get
    End Property

    Public ReadOnly Property Storage As IPackageStorage
        Get
            Return _packageStorage
        End Get
    End Property

    Public ReadOnly Property PSFStorage As IPSFStorage
        Get
            Return _psfStorage
        End Get
    End Property

    Public ReadOnly Property PackageData As IEnumerable(Of IPackageDataInfo)
        Get
            Return _packageData
        End Get
    End Property

    Public ReadOnly Property IsFullyCompressed As Boolean
        Get
            Return _packageId.IsFullyCompressed
        End Get
    End Property

    Public ReadOnly Property IsCompressed As Boolean
        Get
            Return CompressionFlag <> CompressionFlag.None
        End Get
    End Property

    ''' <summary>
    ''' Before ReadHeader sets a storage, the summary's flag is returned; afterwards the storage's
    ''' flag is returned.
    ''' </summary>
    Public ReadOnly Property CompressionFlag As CompressionFlag
        Get
            If _packageStorage Is Nothing Then
                Return _summary.CompressionFlag
            End If
            Return _packageStorage.CompressionFlag
        End Get
    End Property

    Public ReadOnly Property FileInfo As FileInfo
        Get
            Return _fileInfo
        End Get
    End Property

    Public ReadOnly Property RelativePathFileName As String
        Get
            Return _relativePathFileName
        End Get
    End Property

    Public ReadOnly Property RelativePathFileNameLowerCase As String
        Get
            Return _relativePathFileNameLowerCase
        End Get
    End Property

    Public ReadOnly Property PackageFolder As IPackageFolder
        Get
            Return _packageFolder
        End Get
    End Property

    Public ReadOnly Property Profile As IPackageProfile
        Get
            Return _profile
        End Get
    End Property

    Public ReadOnly Property Names As IEnumerable(Of FNameEntry)
        Get
            Return _names
        End Get
    End Property

    Public ReadOnly Property ObjectImports As IEnumerable(Of FObjectImport)
        Get
            Return _objectImports
        End Get
    End Property

    Public ReadOnly Property ObjectExports As IEnumerable(Of FObjectExport)
        Get
            Return _objectExports
        End Get
    End Property

    Public ReadOnly Property Summary As FPackageFileSummary
        Get
            Return _summary
        End Get
    End Property

    Public ReadOnly Property ObjectsDataRange As IDataRange
        Get
            Return _objectsDataRange
        End Get
    End Property

    ''' <summary>
    ''' Each edit replaces the table with a new array, appending at the end. ReadHeader must have
    ''' filled the table first.
    ''' </summary>
    Public Sub AddObjectExportEntry(entry As FObjectExport)
        _objectExports = _objectExports.Append(entry).ToArray()
    End Sub

    Public Sub RemoveObjectExportEntry(entry As FObjectExport)
        ' Except is a set operation: it removes every entry equal to entry and also collapses any
        ' duplicates left in the table.
        _objectExports = _objectExports.Except({entry}).ToArray()
    End Sub

    Public Sub AddObjectImportEntry(entry As FObjectImport)
        _objectImports = _objectImports.Append(entry).ToArray()
    End Sub

    Public Sub RemoveObjectImportEntry(index As Integer)
        ' An index past the last entry is ignored. A negative index reaches RemoveAt and throws.
        ' Entries after the removed one move down one index.
        If index > _objectImports.Count - 1 Then Return
        Dim importList = _objectImports.ToList()
        importList.RemoveAt(index)
        _objectImports = importList.ToArray()
    End Sub

    Public Sub AddNameEntry(entry As FNameEntry)
        _names = _names.Append(entry).ToArray()
    End Sub

    Public Sub RemoveNameEntry(index As Integer)
        If index > _names.Count - 1 Then Return
        Dim namesList = _names.ToList()
        namesList.RemoveAt(index)
        _names = namesList.ToArray()
    End Sub

    ''' <summary>
    ''' Reads only the identity and profile, using the game's platform and LZX recompression
    ''' setting; the header is not read here.
    ''' </summary>
    Public Shared Function GetPackage(fileInfo As FileInfo, packageFolder As IPackageFolder) As UPKPackage
        Dim result = New UPKPackage(fileInfo, packageFolder)
        Dim game = packageFolder.GameComponent.Game
        result.ReadId(game.Platform, game.LZXrecompression)
        If result.Id.FileVersion = game.PackageFileVersion Then
            Dim version = result.Id.LicenseeVersion
            Dim licenseeCheck = version = game.PackageLicenseeVersion
        End If
        Return result
    End Function

    Public Shared Function ReadPackageId(fileInfo As FileInfo) As PackageId
        Dim result As PackageId = Nothing
        Dim signature = New Signature()

        ' The first pass reads the signature as little-endian to learn the file's byte order. The
        ' second pass rereads from offset 0 in that order to fill the whole identity.
        Using reader = New UUncompressedBinaryReader(fileInfo, 0, Endianness.LittleEndian)
            signature.Read(reader, Nothing)
        End Using

        Using reader = New UUncompressedBinaryReader(fileInfo, 0, signature.Endianness)
            result = New PackageId(fileInfo, signature)
            result.Read(reader, Nothing)
        End Using

        Return result
    End Function

    Public Sub ReadId(platform As Platforms, lzxRecompression As CompressionFlag)
        _packageId = ReadPackageId(_fileInfo)
        ' The profile depends on both version numbers plus the platform, and later reads and
        ' writes are shaped by it.
        _profile = New PackageProfile(_packageId.FileVersion, _packageId.LicenseeVersion, platform, lzxRecompression)
    End Sub

#Region "ReadHeader"
    Public Sub ReadHeader(platform As Platforms, lzxRecompression As CompressionFlag)
        ' The identity and profile are re-read, so ReadHeader also works on a package that never
        ' had ReadId called.
        ReadId(platform, lzxRecompression)
        If _packageId.IsFullyCompressed Then
            ' For a fully compressed file, the storage exposes a decompressed view, and the
            ' summary is read from the header offset recorded in the identity.
            _packageStorage = New FullyCompressedPackageStorage(_fileInfo, _profile.Id.Endianness, _packageId.FullyCompressedHeader, _packageId.CompressionFlag, _profile)
            Using reader = _packageStorage.BinaryIOFactory.CreateReader(_packageId.FullyCompressedHeaderOffset)
                _summary.Read(reader, _profile)
                _afterSummaryOffset = reader.Position
            End Using

            _packageData.Add(CreateSummaryPackageData(_afterSummaryOffset))
            _headerDataBlocks = GetSortedHeaderBlocks(_summary)
            _packageData.AddRange(InitPackageData(_headerDataBlocks))
        Else
            ' Other files are read raw; the summary starts after the local data whose size the
            ' identity computes for this profile.
            Using reader = New UUncompressedBinaryReader(_fileInfo, 0, _packageId.Signature.Endianness)
                reader.Seek(_packageId.GetCalculatedLocalDataSize(_profile), SeekOrigin.Begin)
                _summary.Read(reader, _profile)
                _afterSummaryOffset = reader.Position
                _headerDataBlocks = GetSortedHeaderBlocks(_summary)
                Dim summaryPackageData = CreateSummaryPackageData(_afterSummaryOffset)
                _packageData.Add(CreateSummaryPackageData(_afterSummaryOffset))
                _packageData.AddRange(InitPackageData(_headerDataBlocks))
                ' The chunk table follows the summary and is read with the same reader.
                ' _afterSummaryOffset then moves past it by the size the chunk collection reports,
                ' so extra data is read after the chunks.
                If _summary.CompressionFlag <> CompressionFlag.None Then
                    Dim compressedStorage = New CompressedPackageStorage(_fileInfo, _packageId.Signature.Endianness, _summary.CompressionFlag, summaryPackageData)
                    compressedStorage.Read(reader, _profile)
                    _packageStorage = compressedStorage
                    _afterSummaryOffset += compressedStorage.ChunkDefinitionCollection.UncompressedDataRange.Size
                Else
                    _packageStorage = New UncompressedPackageStorage(_fileInfo, _packageId.Signature.Endianness, summaryPackageData, _profile)
                End If
            End Using
        End If
        ' From here on, every read goes through the storage's factory, which addresses
        ' uncompressed offsets whatever the file's compression.
        _binaryIOFactory = _packageStorage.BinaryIOFactory
        _extraData = New FPackageFileExtraData()
        Using reader = _binaryIOFactory.CreateReader(_afterSummaryOffset)
            _extraData.Read(reader, Profile)
        End Using

        _psfStorage = _extraData.GetPSFStorage(_fileInfo, Profile)

        ' A table is read only when its block exists, i.e. its count is above zero. The block size
        ' is the sum of the entries' measured sizes, e.g. names of 12, 9 and 15 bytes give 36.
        If _headerDataBlocks.ContainsKey(DataBlockKeys.NameArray) Then
            Using reader = _binaryIOFactory.CreateReader(_summary.NameArray.Offset)
                _names = ArrayReader.Read(Of FNameEntry)(reader, _summary.NameArray.Count, Profile)
                _headerDataBlocks(DataBlockKeys.NameArray).SetSize(_names.Sum(Function(x) x.MeasuredByteRange.Size))
            End Using
        Else
            _names = New FNameEntry() {}
        End If

        If _headerDataBlocks.ContainsKey(DataBlockKeys.ImportArray) Then
            Using reader = _binaryIOFactory.CreateReader(_summary.ImportArray.Offset)
                _objectImports = ArrayReader.Read(Of FObjectImport)(reader, _summary.ImportArray.Count, Profile)
                _headerDataBlocks(DataBlockKeys.ImportArray).SetSize(_objectImports.Sum(Function(x) x.MeasuredByteRange.Size))
            End Using
        Else
            _objectImports = New FObjectImport() {}
        End If

        Dim exportSize As Long = 0
        If _headerDataBlocks.ContainsKey(DataBlockKeys.ExportArray) Then
            Using reader = _binaryIOFactory.CreateReader(_summary.ExportArray.Offset)
                _objectExports = ArrayReader.Read(Of FObjectExport)(reader, _summary.ExportArray.Count, Profile)
                exportSize = _objectExports.Sum(Function(x) x.MeasuredByteRange.Size)
                _headerDataBlocks(DataBlockKeys.ExportArray).SetSize(exportSize)
            End Using

            ' The objects range spans from the smallest serialized offset to the largest end among
            ' exports with data, gaps included. For example, exports at 500..599 and 800..899 give
            ' 500..899.
            Dim dataExports = _objectExports.Where(Function(x) x.SerializedData.Offset > 0 AndAlso x.SerializedData.Size > 0).ToArray()
            If dataExports.Any() Then
                _objectsDataRange = DataRange.FromOffsets(dataExports.Min(Function(x) x.SerializedData.Offset), dataExports.Max(Function(x) x.SerializedData.EndOffset))
            End If
        Else
            _objectExports = New FObjectExport() {}
        End If
        ' Same condition under which GetSortedHeaderBlocks added the DependsData key. The range
        ' runs from the depends offset to the last header byte, HeaderSize - 1.
        If Profile.Summary.HasDependsOffset AndAlso _summary.DependsOffset IsNot Nothing Then
            _headerDataBlocks(DataBlockKeys.DependsData).DataRange = DataRange.FromOffsets(_summary.DependsOffset.Offset, _summary.HeaderSize - 1)
        End If
    End Sub
#End Region

    Public Sub UpdateCompressionFlag(compressionFlag As CompressionFlag)
        ' Only switching between two compression methods is allowed. Moving to or from None throws
        ' before anything is written.
        If (Me.CompressionFlag = CompressionFlag.None AndAlso compressionFlag <> CompressionFlag.None) OrElse (Me.CompressionFlag <> CompressionFlag.None AndAlso compressionFlag = CompressionFlag.None) Then Throw New InvalidOperationException($"Package compression method cannot be changed from '{Me.CompressionFlag}' to '{compressionFlag}'")
        _summary.UpdateAndWriteCompressionFlag(Me, compressionFlag, Profile)
    End Sub

    Public Function GetDataBlockRange(key As DataBlockKeys) As IDataRange
        ' An absent key throws KeyNotFoundException. The range is Nothing for a block that was
        ' never measured.
        Return _headerDataBlocks(key).DataRange
    End Function

    Public Sub InsertInDataBlock(sizeDiff As Integer, minOffset As Long)
        ' Zero or negative sizes are ignored, so this path only grows data.
        If sizeDiff <= 0 Then Return
        _summary.UpdateAndWriteOffsets(Me, minOffset, sizeDiff, Profile)

        ' Min throws when no export has serialized data. Header size grows only when the insertion
        ' point lies before the first object data, i.e. inside the header.
        Dim objectsStart = _objectExports.Where(Function(x) x.SerializedData.Offset > 0 AndAlso x.SerializedData.Size > 0).Min(Function(x) x.SerializedData.Offset)
        If minOffset < objectsStart Then
            _summary.UpdateHeaderSize(Me, sizeDiff, Profile)
        End If

        ' The storage inserts the bytes after the summary fields describing them are updated.
        _packageStorage.InsertData(minOffset, sizeDiff, Profile)
    End Sub

    ''' <summary>
    ''' Writes the new offset and the table's current count into the summary, then moves the block
    ''' by offset minus its old start. For example, 200 moved to 260 shifts it by 60 with its size
    ''' kept.
    ''' </summary>
    Public Sub UpdateAndWriteTableOffsetAndCount(dataBlockKey As DataBlockKeys, offset As Long)
        Select Case dataBlockKey
            Case DataBlockKeys.NameArray
                _summary.UpdateAndWriteNameOffsetAndCount(Me, offset, _names.Count, Profile)
            Case DataBlockKeys.ImportArray
                _summary.UpdateAndWriteObjectImportOffsetAndCount(Me, offset, _objectImports.Count, Profile)
            Case DataBlockKeys.ExportArray
                _summary.UpdateAndWriteObjectExportOffsetAndCount(Me, offset, _objectExports.Count, Profile)
        End Select
        _headerDataBlocks(dataBlockKey).ShiftOffsets(offset - _headerDataBlocks(dataBlockKey).DataRange.Offset)
    End Sub

    ''' <summary>
    ''' Keys other than the three tables write nothing.
    ''' </summary>
    Public Sub WriteTable(writer As IUBinaryWriter, dataBlockKey As DataBlockKeys, sizeDiff As Integer)
        Select Case dataBlockKey
            Case DataBlockKeys.NameArray
                WriteTable(Of FNameEntry)(writer, _names, sizeDiff)
            Case DataBlockKeys.ImportArray
                WriteTable(Of FObjectImport)(writer, _objectImports, sizeDiff)
            Case DataBlockKeys.ExportArray
                WriteTable(Of FObjectExport)(writer, _objectExports, sizeDiff)
        End Select
    End Sub

    ''' <summary>
    ''' Entries are written in table order. When the table shrank (sizeDiff negative), zero bytes
    ''' fill the old space, e.g. -6 writes six null bytes. Growth is not padded.
    ''' </summary>
    Private Sub WriteTable(Of TEntry As IFileData)(writer As IUBinaryWriter, table As IEnumerable(Of TEntry), sizeDiff As Integer)
        For Each entry In table
            entry.Write(writer, _profile)
        Next
        If sizeDiff < 0 Then
            writer.WriteNullBytes(-1 * sizeDiff)
        End If
    End Sub

    Public Sub WritePackageExtraData()
        Using writer = _binaryIOFactory.CreateWriter(_afterSummaryOffset)
            _extraData.Write(writer, Profile)
        End Using
    End Sub

    ''' <summary>
    ''' Every measured block starting at or after minOffset is shifted, including the target block
    ''' if it qualifies. Then the target grows by sizeDiff. For example, names at 100 (size 300) and
    ''' imports at 400 with minOffset 400 and sizeDiff 20 put imports at 420 and names at size 320.
    ''' </summary>
    Public Sub UpdateDataBlocks(dataBlockKey As DataBlockKeys, sizeDiff As Integer, minOffset As Long)
        For Each item In _headerDataBlocks
            If item.Value.DataRange IsNot Nothing AndAlso item.Value.DataRange.Offset >= minOffset Then
                item.Value.ShiftOffsets(sizeDiff)
            End If
        Next
        _headerDataBlocks(dataBlockKey).SetSize(_headerDataBlocks(dataBlockKey).DataRange.Size + sizeDiff)
    End Sub

    ''' <summary>
    ''' Inclusive range from byte 0 to the last summary byte.
    ''' </summary>
    Private Function CreateSummaryPackageData(afterSummaryOffset As Long) As IPackageDataInfo
        Return PackageDataInfo.FromOffsets(0, afterSummaryOffset - 1, "Package summary")
    End Function

    ''' <summary>
    ''' Each block runs up to one byte before the next block's start, e.g. names at 100 and imports
    ''' at 400 give names 100..399. The last block gets no entry because nothing follows it. This
    ''' relies on the values being enumerated in the order GetSortedHeaderBlocks added them.
    ''' </summary>
    Private Function InitPackageData(headerDataBlocks As IReadOnlyDictionary(Of DataBlockKeys, DataBlock)) As IEnumerable(Of IPackageDataInfo)
        Dim result = New List(Of IPackageDataInfo)()
        For i = 0 To headerDataBlocks.Values.Count - 1
            Dim currentBlock = headerDataBlocks.Values.ElementAtOrDefault(i)
            Dim endOffset As Long = 0
            If i < headerDataBlocks.Values.Count - 1 Then
                endOffset = headerDataBlocks.Values.ElementAtOrDefault(i + 1).Offset
                result.Add(PackageDataInfo.FromOffsets(currentBlock.Offset, endOffset - 1, currentBlock.Key.ToString()))
            End If
        Next
        Return result
    End Function

    Public Function GetStorageName(uncompressedOffset As Long) As String
        Return _packageStorage.GetStorageName(uncompressedOffset)
    End Function

    ''' <summary>
    ''' Offsets are uncompressed positions; the storage's factory handles any compression
    ''' underneath.
    ''' </summary>
    Public Function CreateDataReader(offset As Long) As IUBinaryReader
        Return _binaryIOFactory.CreateReader(offset)
    End Function

    Public Function CreateDataWriter(offset As Long) As IUBinaryWriter
        Return _binaryIOFactory.CreateWriter(offset)
    End Function

    Public Sub PrintDiskFileLayout()
        _packageStorage.PrintLayout()
    End Sub

    Public Sub PrintHeaderInfo()
        ' The name, import and export blocks are indexed below without a check, so a package
        ' lacking any of them throws KeyNotFoundException here, as does Max on an empty export
        ' table.
        Dim exportDataEndOffset = _objectExports.Max(Function(x) x.SerializedData.EndOffset)
        Dim startOffset As Long = 0
        Dim compressionOffset As Long = 0

        Dim packageDepsDataRange = DataRange.FromOffsets(exportDataEndOffset + 1, startOffset)
        If packageDepsDataRange.Size > 0 Then Throw New InvalidOperationException()

        Dim headerDataRange = GetActualDataRange(_headerDataBlocks(DataBlockKeys.NameArray).DataRange, compressionOffset)
        headerDataRange = GetActualDataRange(_headerDataBlocks(DataBlockKeys.ImportArray).DataRange, compressionOffset)
        headerDataRange = GetActualDataRange(_headerDataBlocks(DataBlockKeys.ExportArray).DataRange, compressionOffset)
        Dim dependsDataRange As IDataRange = DataRange.Null()
        If _profile.Summary.HasDependsOffset Then
            headerDataRange = GetActualDataRange(_headerDataBlocks(DataBlockKeys.DependsData).DataRange, compressionOffset)
        End If

        If _summary.SerializedOffset IsNot Nothing Then
            Dim bulkData = _summary.SerializedOffset.Offset + compressionOffset
        End If
    End Sub

    ''' <summary>
    ''' Bulk data is looked up in the extra data by id and index under the current profile.
    ''' </summary>
    Public Function GetBulkDataStorage(id As ULong, index As Integer) As IBulkDataStorage
        Return _extraData.GetBulkDataStorage(id, index, Profile)
    End Function

    ''' <summary>
    ''' A block is added only for a non-empty table, or for a depends or serialized offset that the
    ''' profile supports and the summary holds. Sorting by offset makes dictionary order follow file
    ''' layout. Each key is added at most once.
    ''' </summary>
    Private Overloads Function GetSortedHeaderBlocks(summary As FPackageFileSummary) As IReadOnlyDictionary(Of DataBlockKeys, DataBlock)
        Dim result = New Dictionary(Of DataBlockKeys, DataBlock)()
        Dim headerBlocks = New List(Of DataBlock)()
        If summary.NameArray.Count > 0 Then headerBlocks.Add(New DataBlock(DataBlockKeys.NameArray, summary.NameArray.Offset))
        If summary.ImportArray.Count > 0 Then headerBlocks.Add(New DataBlock(DataBlockKeys.ImportArray, summary.ImportArray.Offset))
        If summary.ExportArray.Count > 0 Then headerBlocks.Add(New DataBlock(DataBlockKeys.ExportArray, summary.ExportArray.Offset))
        If _profile.Summary.HasDependsOffset AndAlso summary.DependsOffset IsNot Nothing Then headerBlocks.Add(New DataBlock(DataBlockKeys.DependsData, summary.DependsOffset.Offset))
        If _profile.Summary.HasSerializedOffset AndAlso summary.SerializedOffset IsNot Nothing Then headerBlocks.Add(New DataBlock(DataBlockKeys.SerializedData, summary.SerializedOffset.Offset))

        Dim sortedHeaderBlocks = headerBlocks.OrderBy(Function(x) x.Offset).ToArray()
        For Each item In sortedHeaderBlocks
            result.Add(item.Key, item)
        Next
        Return result
    End Function

    ''' <summary>
    ''' Shifts both ends by the same amount, e.g. 100..199 with offset 16 gives 116..215.
    ''' </summary>
    Private Function GetActualDataRange(dataRange As DataRange, compressionOffset As Long) As DataRange
        Return DataRange.FromOffsets(dataRange.Offset + compressionOffset, dataRange.EndOffset + compressionOffset)
    End Function

    Private Sub DebugOffsets(startOffset As Long, readSize As Long, nextOffset As Long, currentBlockName As String, nextBlockName As String)
        ' A non-zero diff means the read stopped short of, or overran, the next block. For
        ' example, start 100, read 290, next 400 gives diff 10.
        Dim diff = nextOffset - (startOffset + readSize)
        If diff <> 0 Then Throw New InvalidOperationException($"{_fileInfo.Name}: Incorrect read size for {currentBlockName}. Missing {diff} bytes of data before {nextBlockName} offset")
    End Sub

End Class

End Namespace
