' Models a bulk-data block in a package file: a small header of flags, element count, payload size
' and offset and an optional key, followed for local storage by the payload bytes. Reading goes
' through ReadDataWithLoadMode, which records in _lastLoadMode how far it got. A header-only pass
' can later be upgraded to load the payload, or be skipped entirely. SetFlags turns raw flag bits
' into storage type, unused state and compression kind, and both Create and the reader rely on it.
' The stream position of the offset field is kept so UpdateLocalDataOffsets and ShiftLocalOffsets
' can rewrite or move it when surrounding data moves.
Imports UPK.Utils.BinaryExports
Imports UPK.Utils.Compressions
Imports UPK.Utils.IO
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.PackageProfiles
Namespace Core
    Public Class FByteBulkData
        Inherits FileDataBase
        Implements IBulkDataStorage

        ''' <summary>
        ''' Compression masks that exist in every profile; SetFlags checks whether a profile-defined
        ''' Oodle or LZ4 mask reuses one of these bits.
        ''' </summary>
        Private Shared ReadOnly Property _standardCompressionFlags As IEnumerable(Of UInt32) = {UConstants.BulkDataMasks.CompressedLzo, UConstants.BulkDataMasks.CompressedZlib, UConstants.BulkDataMasks.CompressedLzx}
        'FByteBulkDataheader variables.
        Private _bulkDataFlags As UInt32
        Private _elementCount As Int32
        ''' <summary>
        ''' Stream position of the size/offset field, or of the combined offset value in the layout
        ''' without that pair; the offset update methods treat zero as unset.
        ''' </summary>
        Private _bulkDataOnDiskPosition As Int64
        Private _bulkDataOnDisk As New UDataBlockRange(UDataBlockFormat.SizeOffset)
        Private _bulkDataKey As Int32
        Private _hasBulkDataKey As Boolean
        ''' <summary>
        ''' Payload bytes exactly as stored, still compressed if a compression flag is set; Nothing
        ''' until loaded.
        ''' </summary>
        Private _diskData() As Byte
        ''' <summary>
        ''' Decompression cache filled lazily by GetUncompressedData and dropped by ClearData.
        ''' </summary>
        Private _uncompressedData() As Byte
        Private _unused As Boolean
        Private _compressionFlag As CompressionFlag
        Private _storageType As BulkDataStorageType
        Private _unknownInt32_AfterBulkDataOnDisk As Int32
        ''' <summary>
        ''' Highest load stage reached so far; ReadDataWithLoadMode compares the requested mode
        ''' against it to decide what to read or skip.
        ''' </summary>
        Private _lastLoadMode As FByteBulkDataLoadMode = FByteBulkDataLoadMode.None
        Private _lastPersistedOffset As Int64

        'Properties.
        Public ReadOnly Property BulkDataOnDisk As UDataBlockRange
            Get
                Return _bulkDataOnDisk
            End Get
        End Property
        Public ReadOnly Property Offset As Int64 Implements IBulkDataStorage.Offset
            Get
                ' For local payloads this is the absolute stream position after a read, because
                ' reading replaces the stored value with the reader position.
                Return _bulkDataOnDisk.Offset
            End Get
        End Property
        Public ReadOnly Property DiskSize As Int64 Implements IBulkDataStorage.DiskSize
            Get
                Return _bulkDataOnDisk.Size
            End Get
        End Property
        Public ReadOnly Property StorageType As BulkDataStorageType
            Get
                Return _storageType
            End Get
        End Property
        Public ReadOnly Property CompressionFlag As CompressionFlag Implements IBulkDataStorage.CompressionFlag
            Get
                Return _compressionFlag
            End Get
        End Property
        Public ReadOnly Property ElementCount As Int32
            Get
                Return _elementCount
            End Get
        End Property
        Public ReadOnly Property UncompressedSize As Int32 Implements IBulkDataStorage.UncompressedSize
            Get
                ' Derived rather than stored, e.g. 10 elements of 4 bytes give 40.
                Return _elementCount * ElementSize
            End Get
        End Property
        Public ReadOnly Property LocalDataOnDiskSize As Int64
            Get
                ' External payloads take no bytes in this stream, so only other storage adds its
                ' size to GetCalculatedLocalDataSize.
                If StorageType = BulkDataStorageType.ExternalFile Then
                    Return 0
                Else
                    Return _bulkDataOnDisk.Size
                End If
            End Get
        End Property
        Public ReadOnly Property IsDataLoaded As Boolean
            Get
                ' True even for an empty array, as Create with zero bytes produces.
                Return _diskData IsNot Nothing
            End Get
        End Property
        'Indicates whether the array element count should be ignored during read/write.
        'This is useful for upk files with zero-size arrays, which contain a corrupt element count.
        Public Property IgnoreElementCount As Boolean
        'Indicates whether data is stored in a TFC file.
        Public ReadOnly Property UsesTFC As Boolean
            Get
                ' A size of -1, as CreateEmptyXBox360ChildStorage sets, and unused blocks both
                ' give false.
                Return StorageType = BulkDataStorageType.ExternalFile AndAlso Not _unused AndAlso _bulkDataOnDisk.Size > 0
            End Get
        End Property
        'Uncompressed disk data.
        Public ReadOnly Property DiskData As Byte()
            Get
                Return _diskData
            End Get
        End Property
        Private _ElementSize As Integer
        Public Property ElementSize As Integer
            Get
                Return _ElementSize
            End Get
            Set(value As Integer)
                _ElementSize = value
            End Set
        End Property

        'Constructor.
        Public Sub New()
            ' One byte per element by default, so element count equals byte count until a caller
            ' sets a larger size.
            ElementSize = 1
        End Sub

        'Methods.
        Public Function GetUncompressedData(profile As IPackageProfile) As Byte()
            ' Requires a read with HeaderWithLocalData or Create with bytes. Uncompressed payloads
            ' return the same array; compressed ones are decompressed once, and the cache is
            ' reused on later calls whatever profile is passed.
            If _diskData Is Nothing Then Throw New InvalidOperationException("Disk data must be loaded first")
            If _compressionFlag = CompressionFlag.None Then
                Return _diskData
            Else
                'Initialize uncompressed cache.
                If _uncompressedData Is Nothing Then
                    _uncompressedData = CompressedChunk.ReadUncompressedData(_diskData, profile, _compressionFlag)
                End If
                Return _uncompressedData
            End If
        End Function
        Public Overrides Function GetLocalOffsetRecords(profile As IPackageProfile) As IEnumerable(Of ILocalOffsetRecord)
            ' Reports one record for the payload offset field so callers can patch it when data
            ' moves; external storage has nothing local to patch. With a size/offset pair the
            ' offset follows the size field, 8 bytes in for a 64-bit size and 4 otherwise, e.g. a
            ' field at position 500 with a 32-bit size gives a record at 504. Without the pair the
            ' record points at the combined value itself and stays 32-bit.
            If _storageType = BulkDataStorageType.Local Then
                'On-disk record.
                Dim onDiskOffset As Int64 = 0
                Dim isOnDiskOffset64 As Boolean = False
                If profile.FByteBulkData.HasSizeOffsetOnDisk Then
                    If profile.FByteBulkData.HasDiskDataOffset64 Then isOnDiskOffset64 = True
                    If profile.FByteBulkData.HasDiskDataSize64 Then
                        onDiskOffset = _bulkDataOnDiskPosition + 8
                    Else
                        onDiskOffset = _bulkDataOnDiskPosition + 4
                    End If
                Else
                    onDiskOffset = _bulkDataOnDiskPosition
                End If
                Return {New LocalOffsetRecord(onDiskOffset, isOnDiskOffset64)}
            Else
                Return {}
            End If
        End Function
        Public Sub UpdateLocalDataOffsets(increment As Int64, minOffset As Int64?, package As Adapters.IPackageAdapter)
            ' External payloads live in another file, so nothing here moves.
            If _storageType = BulkDataStorageType.ExternalFile Then Exit Sub
            'If needed, only update the offset if it exceeds the threshold.
            If minOffset.HasValue AndAlso _bulkDataOnDisk.Offset < minOffset Then Exit Sub
            ' The offset is shifted before writing so the value written below is the new one.
            _bulkDataOnDisk.ShiftLocalOffsets(increment, package.Profile)
            'Write the on-disk offset.
            If _bulkDataOnDiskPosition = Nothing Then Throw New InvalidOperationException("bulkDataOnDiskPosition not set")
            ' Writes at the current field position and only afterwards advances that position by
            ' the same increment, so it follows the header as it moves.
            Using writer = package.CreateWriter(_bulkDataOnDiskPosition)
                If package.Profile.FByteBulkData.HasSizeOffsetOnDisk Then
                    _bulkDataOnDisk.Write(writer, package.Profile)
                    _lastPersistedOffset = _bulkDataOnDisk.Offset
                Else
                    ' The layout without a size/offset pair stores offset plus element count,
                    ' matching WriteData and split apart again in ReadDataWithLoadMode.
                    writer.WriteInt32(_bulkDataOnDisk.Offset + _elementCount)
                End If
            End Using
            _bulkDataOnDiskPosition += increment
        End Sub
        ''' <summary>
        ''' Moves only the in-memory offset and field position, with no threshold check and no
        ''' write, unlike UpdateLocalDataOffsets; a zero increment or external storage changes
        ''' nothing.
        ''' </summary>
        Public Overrides Sub ShiftLocalOffsets(increment As Int64, profile As IPackageProfile)
            If increment = 0 Then Exit Sub
            If _storageType = BulkDataStorageType.ExternalFile Then Exit Sub
            _bulkDataOnDisk.ShiftLocalOffsets(increment, profile)
            If _bulkDataOnDiskPosition = Nothing Then Throw New InvalidOperationException("Cannot shift read position if it has not been set!")
            _bulkDataOnDiskPosition += increment
        End Sub
        ''' <summary>
        ''' Builds an external, unused block with no bytes and zero elements, then sets its size to
        ''' -1, so UsesTFC gives false and LocalDataOnDiskSize gives 0.
        ''' </summary>
        Public Shared Function CreateEmptyXBox360ChildStorage(offset As Int64, profile As IPackageProfile) As FByteBulkData
            Dim e = FByteBulkData.Create(CompressionFlag.None, offset, New Byte() {}, 0, True, True, profile)
            e.BulkDataOnDisk.Size = -1
            Return e
        End Function
        Public Shared Function Create(compressionFlags As CompressionFlag, offsetOnDisk As Int64, diskData As Byte(), elementCount As Integer, isExternalFile As Boolean, unused As Boolean, profile As IPackageProfile) As FByteBulkData
            ' The array length becomes the on-disk size, and keeping the bytes marks the block as
            ' fully loaded so WriteData accepts it.
            Dim bd = Create(compressionFlags, offsetOnDisk, diskData.Count, elementCount, isExternalFile, unused, profile)
            bd._diskData = diskData
            bd._lastLoadMode = FByteBulkDataLoadMode.HeaderWithLocalData
            Return bd
        End Function
        ''' <summary>
        ''' Assembles flag bits from the arguments, then lets SetFlags derive storage type, unused
        ''' state and compression from them, so the instance matches what reading those bits would
        ''' produce. offsetOnDisk is where the header starts; payload and field positions are
        ''' computed from it.
        ''' </summary>
        Public Shared Function Create(compressionFlag As CompressionFlag, offsetOnDisk As Int64, sizeOnDisk As Int32, elementCount As Int32, isExternalFile As Boolean, unused As Boolean, profile As IPackageProfile) As FByteBulkData
            Dim bulk As New FByteBulkData
            Dim bulkDataAbsoluteOffset As Int64 = 0
            If isExternalFile Then
                ' External offsets point into the other file and are used unchanged.
                bulkDataAbsoluteOffset = offsetOnDisk
                bulk._bulkDataFlags = UConstants.BulkDataMasks.StoreInSeparateFile
            Else
                ' Local payload starts right after the header. The range on this fresh instance is
                ' not yet switched to 64-bit fields (that happens below), so each 64-bit field
                ' adds 4 more bytes. E.g. a layout without the size/offset pair, with flags and no
                ' key, gives a 12-byte header and payload at offsetOnDisk + 12.
                bulkDataAbsoluteOffset = offsetOnDisk + bulk.GetCalculatedHeaderSize(profile)
                If profile.FByteBulkData.HasDiskDataOffset64 Then bulkDataAbsoluteOffset += 4
                If profile.FByteBulkData.HasDiskDataSize64 Then bulkDataAbsoluteOffset += 4
            End If
            If unused Then bulk._bulkDataFlags = bulk._bulkDataFlags Or UConstants.BulkDataMasks.Unused
            CompressionFlags.Validate(compressionFlag)
            If compressionFlag = CompressionFlag.LZO Then
                bulk._bulkDataFlags = bulk._bulkDataFlags Or UConstants.BulkDataMasks.CompressedLzo
            ElseIf compressionFlag = CompressionFlag.LZX Then
                bulk._bulkDataFlags = bulk._bulkDataFlags Or UConstants.BulkDataMasks.CompressedLzx
            ElseIf compressionFlag = CompressionFlag.ZLIB Then
                bulk._bulkDataFlags = bulk._bulkDataFlags Or UConstants.BulkDataMasks.CompressedZlib
            ElseIf compressionFlag = CompressionFlag.LZ4 AndAlso profile.FByteBulkData.LZ4CompressionFlag > 0 Then
                bulk._bulkDataFlags = bulk._bulkDataFlags Or profile.FByteBulkData.LZ4CompressionFlag
            ElseIf compressionFlag = CompressionFlag.Oodle AndAlso profile.FByteBulkData.OodleCompressionFlag > 0 Then
                bulk._bulkDataFlags = bulk._bulkDataFlags Or profile.FByteBulkData.OodleCompressionFlag
            End If
            bulk._bulkDataOnDisk = UDataBlockRange.Create(UDataBlockFormat.SizeOffset, bulkDataAbsoluteOffset, sizeOnDisk)
            If profile.FByteBulkData.HasDiskDataOffset64 Then bulk._bulkDataOnDisk.HasOffsets64 = True
            If profile.FByteBulkData.HasDiskDataSize64 Then bulk._bulkDataOnDisk.HasSize64 = True
            If profile.FByteBulkData.HasBulkDataKey Then bulk._hasBulkDataKey = True
            bulk._elementCount = elementCount
            bulk._lastLoadMode = FByteBulkDataLoadMode.HeaderOnly
            ' The field follows the 4-byte flags and, in the pair layout, the 4-byte element
            ' count, matching where ReadDataWithLoadMode records it.
            bulk._bulkDataOnDiskPosition = offsetOnDisk
            If profile.FByteBulkData.HasFlags Then bulk._bulkDataOnDiskPosition += 4
            If profile.FByteBulkData.HasSizeOffsetOnDisk Then bulk._bulkDataOnDiskPosition += 4
            bulk.SetFlags(bulk._bulkDataFlags, profile)
            Return bulk
        End Function
        Public Overrides Function ToString() As String
            Dim s As String = String.Format("Local size: {0}B Storage: {1}, Unused: {2}, Compression: {3}. Flags: {4}", _
                _bulkDataOnDisk.Size, _storageType, _unused, _compressionFlag, _bulkDataFlags)
            If _hasBulkDataKey Then
                ' The key is shown in hex, padded to at least four digits.
                s &= String.Format(", Key: {0:X4}.", _bulkDataKey)
            Else
                s &= "."
            End If
            s &= Environment.NewLine & String.Format("Offset: {0}, Uncompressed Size: {1}B.", _bulkDataOnDisk.Offset, _elementCount * ElementSize)
            Return s
        End Function
        Public Sub Print(Optional prefix As String = "")

        End Sub
        Public Overrides Sub Read(reader As IUBinaryReader, profile As IPackageProfile)
            ' A plain Read loads both header and local payload.
            Read(reader, profile, FByteBulkDataLoadMode.HeaderWithLocalData)
        End Sub
        Public Overloads Sub Read(reader As IUBinaryReader, profile As IPackageProfile, loadMode As FByteBulkDataLoadMode)
            Dim start = reader.Position
            Me.ReadDataWithLoadMode(reader, profile, loadMode)
            ' EndRead gets the start and end of everything consumed, including skipped payload.
            MyBase.EndRead(start, reader.Position, profile)
        End Sub
        Public Overrides Function GetCalculatedLocalDataSize(profile As IPackageProfile) As Long
            Return GetCalculatedHeaderSize(profile) + LocalDataOnDiskSize
        End Function
        Public Function GetCalculatedHeaderSize(profile As IPackageProfile) As Long
            ' Adds 4 bytes for flags, the size/offset range or a 4-byte combined value, 4 for the
            ' element count and 4 for the key, each only when the profile has it; the payload is
            ' excluded.
            Dim val As Long = 0
            If profile.FByteBulkData.HasFlags Then val += 4
            If profile.FByteBulkData.HasSizeOffsetOnDisk Then
                val += _bulkDataOnDisk.GetCalculatedLocalDataSize(profile)
            Else
                val += 4
            End If
            val += 4
            If profile.FByteBulkData.HasBulkDataKey Then val += 4
            Return val
        End Function
        Public Overrides Sub ClearData()
            MyBase.ClearData()
            ' Going back to HeaderOnly lets a later HeaderWithLocalData read fetch the payload
            ' again, since reading only reloads when the requested mode exceeds the last one.
            If _lastLoadMode > FByteBulkDataLoadMode.HeaderOnly Then
                _lastLoadMode = FByteBulkDataLoadMode.HeaderOnly
                _diskData = Nothing
                _uncompressedData = Nothing
            End If
        End Sub
        Protected Overrides Sub ReadData(reader As IUBinaryReader, profile As IPackageProfile)
            Me.ReadDataWithLoadMode(reader, profile, FByteBulkDataLoadMode.HeaderWithLocalData)
        End Sub
        ''' <summary>
        ''' Reads in stages: the first call parses the header, a later call with a higher mode skips
        ''' the header and reads the payload, and a call with the same or lower mode skips the whole
        ''' block. Header parsing fills flags via SetFlags, element count, the size/offset range and
        ''' the key. It then checks size against element count and moves the local offset to the
        ''' actual reader position.
        ''' </summary>
        Private Sub ReadDataWithLoadMode(reader As IUBinaryReader, profile As IPackageProfile, loadMode As FByteBulkDataLoadMode)
            If Not profile.FByteBulkData.IsSupported Then Throw New NotSupportedException(profile.FByteBulkData.UnsupportedProfileMessage)
            'If data has been read already, just skip ahead.
            If loadMode <= _lastLoadMode Then
                ' Skips header plus local payload; external payloads add nothing.
                reader.Seek(Me.GetCalculatedLocalDataSize(profile), System.IO.SeekOrigin.Current)
                Exit Sub
            End If
            'If the header has been read already, skip ahead.
            If _lastLoadMode > FByteBulkDataLoadMode.None Then
                Dim headerSize = GetCalculatedHeaderSize(profile)
                reader.Seek(headerSize, System.IO.SeekOrigin.Current)
            Else
                If profile.FByteBulkData.HasFlags Then
                    _bulkDataFlags = reader.ReadUInt32()
                    SetFlags(_bulkDataFlags, profile)
                End If
                If profile.FByteBulkData.HasSizeOffsetOnDisk Then
                    ' In this layout the element count comes before the range, whose position is
                    ' kept for later offset rewrites.
                    _elementCount = reader.ReadInt32()
                    If profile.FByteBulkData.HasDiskDataOffset64 Then _bulkDataOnDisk.HasOffsets64 = True
                    If profile.FByteBulkData.HasDiskDataSize64 Then _bulkDataOnDisk.HasSize64 = True
                    _bulkDataOnDiskPosition = reader.Position
                    _bulkDataOnDisk.Read(reader, profile)
                    _lastPersistedOffset = _bulkDataOnDisk.Offset
                Else
                    _bulkDataOnDiskPosition = reader.Position
                    ' Here the stored value is offset plus element count, and the element count
                    ' doubles as byte size, e.g. stored 1200 with 200 elements gives offset 1000
                    ' and size 200.
                    Dim tempOffset = reader.ReadInt32()
                    _elementCount = reader.ReadInt32()
                    'Set offset to the start of the data.
                    _bulkDataOnDisk.Offset = tempOffset - _elementCount
                    _bulkDataOnDisk.Size = _elementCount
                End If
                If profile.FByteBulkData.HasBulkDataKey Then
                    _bulkDataKey = reader.ReadInt32()
                    _hasBulkDataKey = True
                End If
                CompressionFlags.Validate(_compressionFlag)
                ' Only uncompressed local data can be checked, because compressed sizes differ
                ' from element count times element size, e.g. 10 elements of 4 bytes need a size
                ' of 40. A size of zero passes.
                If Not Me.IgnoreElementCount AndAlso _storageType = BulkDataStorageType.Local AndAlso _
                    _compressionFlag = CompressionFlag.None Then
                    If _bulkDataOnDisk.Size > 0 AndAlso _bulkDataOnDisk.Size <> _elementCount * ElementSize Then
                        Throw New InvalidOperationException(String.Format("FByteBulkData: Invalid BulkDataOnDisk size {0}B for elements {1}x{2}B with compression {3}", _bulkDataOnDisk.Size, _elementCount, ElementSize, _compressionFlag))
                    End If
                End If
                'Set correct disk location for local data.
                If _bulkDataOnDisk.Size > 0 AndAlso _
                    Not _unused Then
                    If _storageType = BulkDataStorageType.Local Then
                        Validation.ValidateReaderPos(Me.GetType, reader.Position, _bulkDataOnDisk.Offset, False)
                        ' After the validation call, the offset is taken from the actual stream
                        ' position rather than the stored value.
                        _bulkDataOnDisk.Offset = reader.Position
                    ElseIf _storageType <> BulkDataStorageType.ExternalFile Then
                        ' Any storage other than local or external, such as separate data, is
                        ' rejected when it is in use with a positive size.
                        Throw New NotSupportedException(String.Format("Storage type {0} not supported for disk size {1}", _storageType, _bulkDataOnDisk.Size))
                    End If
                End If
            End If
            'Skip local data if not queried for.
            If _storageType = BulkDataStorageType.Local AndAlso _
                _bulkDataOnDisk.Size > 0 Then
                Validation.ValidateReaderPos(Me.GetType, reader.Position, _bulkDataOnDisk.Offset, False)
                ' Bytes are read only when this call raises the mode to HeaderWithLocalData;
                ' otherwise the payload is skipped so the reader still ends after the block.
                If _lastLoadMode <> loadMode AndAlso _
                    loadMode = FByteBulkDataLoadMode.HeaderWithLocalData Then
                    _diskData = reader.ReadBytes(_bulkDataOnDisk.Size)
                Else
                    reader.Seek(_bulkDataOnDisk.Size, System.IO.SeekOrigin.Current)
                End If
            End If
            _lastLoadMode = loadMode
        End Sub
        ''' <summary>
        ''' Writes the header in the layout the reader expects, then the local payload as stored,
        ''' still compressed if flagged.
        ''' </summary>
        Protected Overrides Sub WriteData(writer As IUBinaryWriter, profile As IPackageProfile)
            If Not profile.FByteBulkData.IsSupported Then Throw New NotSupportedException(profile.FByteBulkData.UnsupportedProfileMessage)
            If profile.FByteBulkData.HasFlags Then
                writer.WriteUInt32(_bulkDataFlags)
            End If
            If profile.FByteBulkData.HasSizeOffsetOnDisk Then 'PC/PS3.
                writer.WriteInt32(_elementCount)
                _bulkDataOnDisk.Write(writer, profile)
                _lastPersistedOffset = _bulkDataOnDisk.Offset
            Else 'XBOX.
                ' Offset plus element count, which the reader splits back apart.
                writer.WriteInt32(_bulkDataOnDisk.Offset + _elementCount)
                writer.WriteInt32(_elementCount)
            End If
            If profile.FByteBulkData.HasBulkDataKey Then
                writer.WriteInt32(_bulkDataKey)
            End If
            'Write local data.
            If _storageType = BulkDataStorageType.Local Then
                ' An unused block may not claim any elements.
                If _unused AndAlso _elementCount > 0 Then
                    Throw New InvalidOperationException(String.Format("Unused storage with element count {0}", _elementCount))
                ElseIf _bulkDataOnDisk.Size > 0 Then
                    CompressionFlags.Validate(_compressionFlag)
                    ' The payload must be in memory; a header-only read or ClearData leaves none.
                    If _lastLoadMode <> FByteBulkDataLoadMode.HeaderWithLocalData Then
                        Throw New InvalidOperationException("FByteBulkData must be loaded before writing data")
                    End If
                    writer.WriteBytes(_diskData)
                    ' The written byte count is checked against the recorded on-disk size.
                    Validation.ValidateWriteSize(Me.GetType, _diskData.Count, _bulkDataOnDisk.Size)
                End If
            ElseIf _storageType <> BulkDataStorageType.ExternalFile AndAlso _storageType <> BulkDataStorageType.LocalSeparateData Then
                ' External and separate-data storage write only the header.
                Throw New NotSupportedException(String.Format("Writing storage type {0} is not supported", _storageType))
            End If
        End Sub
        'Helpers.
        Private Sub SetFlags(bulkDataFlags As UInt32, profile As IPackageProfile)
            ' Storage and compression are reset first so the result depends only on these bits.
            _unused = ((bulkDataFlags And UConstants.BulkDataMasks.Unused) <> 0)
            _storageType = BulkDataStorageType.Local
            ' SetStorageType cannot throw here because storage was just reset to Local.
            If (bulkDataFlags And UConstants.BulkDataMasks.StoreInSeparateFile) <> 0 Then Me.SetStorageType(BulkDataStorageType.ExternalFile)
            ' Separate data needs a bulk data table in the summary. Without one it throws unless
            ' the profile ignores the flag, and storage then keeps its earlier value. With a table
            ' it is assigned directly, replacing ExternalFile if both bits are set.
            If (bulkDataFlags And UConstants.BulkDataMasks.SeparateData) <> 0 Then
                If profile.Summary.HasBulkDataTable Then
                    _storageType = BulkDataStorageType.LocalSeparateData
                ElseIf Not profile.FByteBulkData.IgnoreSeparateDataFlag Then
                    Throw New NotSupportedException(String.Format("Storage type {0} not supported", BulkDataStorageType.LocalSeparateData))
                End If
            End If
            _compressionFlag = CompressionFlag.None
            ' A second standard compression bit throws, since these calls disallow an earlier
            ' setting.
            If (bulkDataFlags And UConstants.BulkDataMasks.CompressedLzo) <> 0 Then Me.SetCompressionFlags(CompressionFlag.LZO, False)
            If (bulkDataFlags And UConstants.BulkDataMasks.CompressedZlib) <> 0 Then Me.SetCompressionFlags(CompressionFlag.ZLIB, False)
            If (bulkDataFlags And UConstants.BulkDataMasks.CompressedLzx) <> 0 Then Me.SetCompressionFlags(CompressionFlag.LZX, False)
            If profile.FByteBulkData.OodleCompressionFlag > 0 AndAlso (bulkDataFlags And profile.FByteBulkData.OodleCompressionFlag) <> 0 Then
                ' If the profile's mask reuses a standard bit, that bit has already set a standard
                ' kind above, so Oodle may replace it, e.g. an Oodle mask equal to the ZLIB mask
                ' gives Oodle, not an error.
                Dim ignoreMultiple = _standardCompressionFlags.Contains(profile.FByteBulkData.OodleCompressionFlag)
                Me.SetCompressionFlags(CompressionFlag.Oodle, ignoreMultiple)
            End If
            If profile.FByteBulkData.LZ4CompressionFlag > 0 AndAlso (bulkDataFlags And profile.FByteBulkData.LZ4CompressionFlag) <> 0 Then
                ' Same rule for LZ4, checked after Oodle, so LZ4 wins when both masks reuse
                ' standard bits.
                Dim ignoreMultiple = _standardCompressionFlags.Contains(profile.FByteBulkData.LZ4CompressionFlag)
                Me.SetCompressionFlags(CompressionFlag.LZ4, ignoreMultiple)
            End If
        End Sub
        Private Sub SetStorageType(value As BulkDataStorageType)
            ' Only one storage type besides Local may be set.
            If _storageType <> BulkDataStorageType.Local Then
                Throw New InvalidOperationException(String.Format("More than one storage type ({0} + {1}).Incorrect bulk data flags {2}?", _storageType, value, _bulkDataFlags))
            Else
                _storageType = value
            End If
        End Sub
        Private Sub SetCompressionFlags(value As CompressionFlag, ignoreMultipleFlags As Boolean)
            If _compressionFlag <> CompressionFlag.None AndAlso Not ignoreMultipleFlags Then
                Throw New InvalidOperationException(String.Format("More than one compression type ({0} + {1}). Incorrect bulk data flags {2}?", _compressionFlag, value, _bulkDataFlags))
            Else
                _compressionFlag = value
            End If
        End Sub
    End Class

End Namespace
