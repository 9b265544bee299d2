' Represents one block of a package file whose bytes are loaded lazily from disk, optionally
' edited as uncompressed data, recompressed and written back. A read storage decompresses from the
' file on first use. The first request for write data copies that into a write storage and drops
' the read cache. RecompressData turns the write storage into disk bytes and records their length,
' and WriteDiskData then emits them. The DataStatus field enforces that order: edits are allowed
' only before recompression, and writing is refused while edits are pending.
Imports UPK.Utils.Compressions
Imports UPK.Utils.PackageProfiles
Imports UPK.Utils.IO
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.Data.Blocks.Storages

Namespace Data.Blocks

    ''' <summary>
    ''' A block either compressed or uncompressed with no pre-processing step
    ''' UObject Disk Block: Uncompressed or compressed data block from file 
    ''' </summary>
    Public MustInherit Class DiskDataBlockBase : Inherits DiskDataBase : Implements IDataBlock

        ''' <summary>
        ''' GetReadData and GetWriteData accept only these statuses, so both throw once
        ''' RecompressData has moved the block to DestinationRecompressed.
        ''' </summary>
        Private Shared ReadOnly _canReadWriteStatuses As IEnumerable(Of DataStatus) = New DataStatus() {DataStatus.SourceNotLoaded, DataStatus.SourceLoaded, DataStatus.DestinationModified}


        Private _compressionFlag As CompressionFlag
        Private ReadOnly _isDataChunk As Boolean

        Private _uncompressedDataRange As IDataRange

        ''' <summary>
        ''' Null for blocks built from new data; otherwise it reads the file region, through a
        ''' decompressing wrapper when the block is compressed.
        ''' </summary>
        Protected _readStorage As IReadOnlyDataBlock
        ''' <summary>
        ''' Holds either the edited uncompressed data or, for an unedited block, the raw disk bytes
        ''' to copy out; stays null until the first edit, recompression or write.
        ''' </summary>
        Protected _writeStorage As IWriteOnlyDataBlock
        Protected _status As DataStatus
        Private _profile As IPackageProfile

        Private _isDirty As Boolean
        ''' <summary>
        ''' Appended to the read storage name in StorageName to mark blocks made from new data or
        ''' extended by AppendData.
        ''' </summary>
        Private _storageNameSuffix As String


        ''' <summary>
        ''' When initialized from a disk data block, the uncomp data param is Null.
        ''' When initialized for compression from an existing block, we populate the write storage cache
        ''' </summary>
        Public Sub New(fileInfo As System.IO.FileInfo, diskOffset As Long, diskSize As Long, uncompressedOffset As Long, uncompressedSize As Long, compressionFlag As CompressionFlag, profile As IPackageProfile, storageName As String, uncompData() As Byte, isDataChunk As Boolean)
            If fileInfo Is Nothing Then Throw New ArgumentNullException("fileInfo")
            _profile = profile
            _compressionFlag = compressionFlag
            _uncompressedDataRange = DataRange.FromSize(uncompressedOffset, uncompressedSize)
            InitDiskDataRange(diskOffset, diskSize)
            _isDataChunk = isDataChunk

            ' A non-null uncompData means the block starts with edited data and is dirty, so
            ' RecompressData will compress it before it can be written.
            If (uncompData Is Nothing) Then
                ' From file
                If (_compressionFlag = CompressionFlag.None) Then
                    ' With no compression the file bytes are the uncompressed bytes, so no wrapper
                    ' is needed.
                    _readStorage = New ReadOnlyDiskDataBlock(fileInfo, diskOffset, diskSize, storageName, compressionFlag)
                Else
                    Dim rawreader As New ReadOnlyDiskDataBlock(fileInfo, diskOffset, diskSize, storageName, compressionFlag)
                    _readStorage = New ReadOnlyUncompressedDataBlock(rawreader, uncompressedSize, compressionFlag, profile, _isDataChunk)
                End If
                _status = DataStatus.SourceNotLoaded
            Else
                ' For new block created for uncompressed data
                _storageNameSuffix = " (New block)"
                ' The read storage stays null here; later calls guard it with ?., and StorageName
                ' then shows only the suffix.
                _writeStorage = New WriteOnlyUncompressedDataBlock(uncompData, uncompData.Length, _compressionFlag, profile, _isDataChunk)
                _status = DataStatus.DestinationModified
                IsDirty = True
            End If
        End Sub


        Public ReadOnly Property UncompressedDataRange As IDataRange Implements IDataBlock.UncompressedDataRange
            Get
                Return _uncompressedDataRange
            End Get
        End Property

        Public ReadOnly Property CompressionFlag As CompressionFlag Implements IDataBlock.CompressionFlag
            Get
                Return _compressionFlag
            End Get
        End Property

        Public Property IsDirty As Boolean Implements IDataBlock.IsDirty
            Get
                Return _isDirty
            End Get
            Set(value As Boolean)
                _isDirty = value
            End Set
        End Property

        Public Overrides ReadOnly Property StorageName As String
            Get
                Return _readStorage?.Name & _storageNameSuffix
            End Get
        End Property

        Public ReadOnly Property DataBlocks As IEnumerable(Of IDataBlock) Implements IDataBlock.DataBlocks
            Get
                Return {Me}
            End Get
        End Property

        Public Overrides Function GetCalculatedLocalDataSize(profile As PackageProfiles.IPackageProfile) As Long
            Return 0
        End Function

        Public Function GetReadData() As Byte() Implements IDataBlock.GetReadData
            If Not _canReadWriteStatuses.Contains(_status) Then
                Throw New InvalidOperationException($"Cannot create reader. Current status {_status}")
            End If

            ' Once edited, reads come from the write cache so they see the edits; before that, the
            ' data is decompressed from the file and the status advances to SourceLoaded.
            If (_status = DataStatus.DestinationModified) Then
                Return _writeStorage.GetUncompressedData()
            Else
                Dim uncompData As Byte() = _readStorage.GetUncompressedData()
                _status = DataStatus.SourceLoaded

                Return uncompData
            End If
        End Function

        Public Function GetWriteData() As Byte() Implements IDataBlock.GetWriteData
            If Not _canReadWriteStatuses.Contains(_status) Then
                Throw New InvalidOperationException($"Cannot create writer. Current status {_status}")
            End If

            ' The first write request copies the source data into the write cache and drops the
            ' read cache; later calls return the same array, so in-place edits to it land in the
            ' cache. Such edits do not set IsDirty, so callers must set it for RecompressData to
            ' recompress them.
            If (_status = DataStatus.SourceNotLoaded OrElse _status = DataStatus.SourceLoaded) Then
                ' Populate cache when first writer is requested
                CreateWriteOnlyDataBlock(_readStorage.GetUncompressedData(), _readStorage.DiskSize)
            End If

            Return _writeStorage.GetUncompressedData()
        End Function

        Public Sub RecompressData(compressionFlag As CompressionFlag) Implements IDataBlock.RecompressData
            ' An unedited block switching compression is loaded and marked dirty, so its data is
            ' recompressed with the new flag instead of the old disk bytes being copied.
            If compressionFlag <> _compressionFlag AndAlso Not IsDirty Then
                ' Ensure block is read when switching compression profile
                GetWriteData()
                IsDirty = True
            End If

            If (IsDirty) Then
                ' IsDirty set by a caller without GetWriteData leaves no uncompressed cache to
                ' compress.
                If (_status <> DataStatus.DestinationModified) Then
                    Throw New InvalidOperationException($"Invalid IsDirty flag, writer was never created. Current status {_status}")
                End If

                ' If dirty, recompress and update block size
                Dim newBlockSize As Long = _writeStorage.RecompressData(compressionFlag)
                ' Records the new compressed length as the block's disk size.
                UpdateDiskSize(newBlockSize)
            ElseIf (_status <> DataStatus.DestinationRecompressed) Then
                ' If not dirty, create write cache to be written to disk
                _writeStorage = New WriteOnlyDiskDataBlock(_readStorage.GetDiskData(), _compressionFlag)
            End If

            'Remove the cache from read storage to free memory
            _readStorage?.ClearData()

            ' A block stored uncompressed keeps the None flag whatever flag is requested, matching
            ' the write storage, which skips compression when its flag is None.
            If _compressionFlag <> CompressionFlag.None Then _compressionFlag = compressionFlag

            ' From here only WriteDiskData is valid; the get methods throw, and further calls
            ' reuse the existing write cache.
            _status = DataStatus.DestinationRecompressed
            IsDirty = False
        End Sub


        ''' <summary>
        ''' Returns the bytes that overflow maxBlockSize, which are not kept in this block. For
        ''' range 100..199 and offset 150: the first 50 bytes, then the inserted data, then the last
        ''' 50 bytes. For an offset before the block, the inserted data goes in front. For an
        ''' offset after it, the block is left as it is and all the inserted data is returned.
        ''' </summary>
        Public Function InsertData(uncompressedOffset As Long, insertedData() As Byte, maxBlockSize As Long?) As Byte() Implements IDataBlock.InsertData
            Dim excedingData As Byte() = {}
            ' The write cache is loaded first, so even the early return below leaves the block in
            ' DestinationModified.
            Dim currentData As Byte() = GetWriteData()
            Dim newData As Byte() = {}

            ' Inserting at the block's first offset, say 100 in 100..199, gives prev 0 and nxt
            ' 100, so the inserted bytes go in front of the whole block.
            If (_uncompressedDataRange.Contains(uncompressedOffset)) Then
                ' Insert within block
                Dim prev As Int64 = uncompressedOffset - _uncompressedDataRange.Offset
                If (prev > 0) Then
                    newData = newData.Concat(currentData.Take(prev)).ToArray()
                End If
                newData = newData.Concat(insertedData).ToArray()
                Dim nxt As Int64 = _uncompressedDataRange.EndOffset - uncompressedOffset + 1
                If (nxt > 0) Then
                    newData = newData.Concat(currentData.TakeLast(nxt)).ToArray()
                End If
            ElseIf (uncompressedOffset < _uncompressedDataRange.Offset) Then
                ' Insert before the block (but not after)
                newData = insertedData.Concat(currentData).ToArray()
            Else
                Return insertedData
            End If

            'when maxBlockSize is specified, 
            'the uncompressedData should not exceed it when compression is applied
            If maxBlockSize.HasValue Then
                ' With 130 bytes and a cap of 100, exceeding is 30: the last 30 bytes are returned
                ' and the block keeps the first 100.
                Dim blockDataSize As Int64 = newData.Length
                If blockDataSize > maxBlockSize.Value Then
                    Dim exceeding As Int32 = (blockDataSize - maxBlockSize.Value)
                    excedingData = newData.TakeLast(exceeding).ToArray
                    newData = newData.Take(maxBlockSize.Value).ToArray
                End If
            End If

            'Handle disk size update for uncompressed blocks
            If (_uncompressedDataRange.Size() <> newData.Length) Then
                ' The offset stays and only the size changes; only uncompressed blocks have a disk
                ' size equal to the data length here, while compressed ones get theirs from
                ' RecompressData.
                _uncompressedDataRange = DataRange.FromSize(_uncompressedDataRange.Offset, newData.Length)
                If (CompressionFlag = CompressionFlag.None) Then
                    UpdateDiskSize(newData.Length)
                End If
            End If

            CreateWriteOnlyDataBlock(newData, _uncompressedDataRange.Size())
            ' Marked dirty so RecompressData compresses the new data instead of copying the old
            ' disk bytes.
            IsDirty = True

            ' Reports the net growth kept in this block, not the inserted length: a 100-byte block
            ' plus 30 inserted bytes under a cap of 100 reports 0.
            OnDataAppened(newData.Length - currentData.Length)
            Return excedingData
        End Function

        Public Sub InsertData(uncompressedOffset As Long, size As Integer, profile As IPackageProfile) Implements IUncompressedData.InsertData
            ' Inserts size new bytes with no cap; the returned overflow is discarded, and it is
            ' empty except when the offset lies past the block.
            InsertData(uncompressedOffset, ByteArrays.Create(size), Nothing)
        End Sub

        Public Sub AppendData(uncompressedData As Byte(), profile As IPackageProfile) Implements IDataBlock.AppendData
            ' Only compressed blocks can grow by appending.
            If (_compressionFlag = CompressionFlag.None) Then Throw New InvalidOperationException("Cannot append data to an uncompressed data block")
            _storageNameSuffix = " (Extended with new data)"
            Dim uncompDataSizeIncrement As Integer = uncompressedData.Count()

            Dim newData As Byte() = GetWriteData()
            newData = newData.Concat(uncompressedData).ToArray()
            Dim uncompressedSize As Long = newData.Length

            ' The write cache takes the whole array; the disk size set below equals the
            ' uncompressed length until RecompressData records the compressed one.
            CreateWriteOnlyDataBlock(newData, uncompressedSize)
            IsDirty = True
            'not calling InsertData here because IsDirty and storage name rewrite get out of sync with when IsDirty is set to true

            'update disk size due compression 
            UpdateDiskSize(uncompressedSize)
            'update range too
            _uncompressedDataRange = DataRange.FromSize(_uncompressedDataRange.Offset, uncompressedSize)

            ' Reports the appended length, which equals the growth since nothing is capped here.
            OnDataAppened(uncompDataSizeIncrement)
        End Sub


        Public Sub ShiftUncompressedOffset(increment As Integer) Implements IDataBlock.ShiftUncompressedOffset
            ' Moves only the uncompressed range, so a block at 100..199 shifted by 50 becomes
            ' 150..249; the disk range and the data are untouched.
            _uncompressedDataRange = DataRange.FromSize(_uncompressedDataRange.Offset + increment, _uncompressedDataRange.Size())
        End Sub


        Private Sub CreateWriteOnlyDataBlock(uncompressedData As Byte(), diskSize As Long)
            ' Each call replaces the write cache and drops the read cache, leaving the write cache
            ' as the only copy of the data.
            _writeStorage = New WriteOnlyUncompressedDataBlock(uncompressedData, diskSize, _compressionFlag, _profile, _isDataChunk)
            _readStorage?.ClearData()
            _status = DataStatus.DestinationModified
        End Sub

        Public Overrides Sub WriteDiskData(writer As IUBinaryWriter, profile As PackageProfiles.IPackageProfile)
            ' Pending edits must first go through RecompressData, which turns the write cache into
            ' disk bytes.
            If _status = DataStatus.DestinationModified Then
                Throw New InvalidOperationException($"Cannot write data to disk without recompressing. Current status {_status}")
            End If

            ' A block that was never edited or recompressed copies its original disk bytes
            ' unchanged.
            If (_writeStorage Is Nothing) Then _writeStorage = New WriteOnlyDiskDataBlock(_readStorage.GetDiskData(), _compressionFlag)

            ' The writer must stand at the block's disk offset and, after writing, just past its
            ' inclusive end, so the written length must equal the recorded disk size.
            Validation.ValidateWriterPos(Me.GetType(), writer.Position(), DiskDataRange.Offset)
            _writeStorage.WriteDiskData(writer)
            Validation.ValidateWriterPos(Me.GetType(), writer.Position(), DiskDataRange.EndOffset + 1)
        End Sub

        Public Sub ClearCache() Implements IDataBlock.ClearCache
            ' Drops only the read cache; a write cache holding edits is kept.
            _readStorage?.ClearData()
        End Sub


        ''' <summary>For inheritance only!</summary>
        Protected Overridable Sub OnDataAppened(uncompDataSizeIncrement As Long)
        End Sub


        ''' <summary>
        ''' Empty: the block's bytes come from the storages on demand, not from the reader.
        ''' </summary>
        Protected Overrides Sub ReadData(reader As IUBinaryReader, profile As PackageProfiles.IPackageProfile)
        End Sub

        Protected Enum DataStatus
            SourceNotLoaded = 0
            SourceLoaded = 1
            DestinationModified = 2
            DestinationRecompressed = 3
            DestinationWritten = 4
        End Enum

    End Class
End Namespace
