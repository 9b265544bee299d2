' Supplies a block's bytes on demand. ReadOnlyDiskDataBlock reads a fixed region of the file the
' first time it is asked and caches it. ReadOnlyUncompressedDataBlock wraps such a storage and
' turns its bytes into uncompressed data, either as a chunk with its own framing or as a plain
' stream of known size. It then clears the inner cache so only one copy stays in memory. ClearData
' on either releases the cache, and the next request reads the file again, so the file must still
' be readable at its path with the same offsets.
Imports UPK.Utils.Compressions
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.PackageProfiles


Namespace Data.Blocks.Storages



    ''' <summary>
    ''' Read-only block backed by a region of a file. 
    ''' </summary>
    Public Class ReadOnlyDiskDataBlock
        Implements IReadOnlyDataBlock

        Private ReadOnly _fileInfo As System.IO.FileInfo
        Private ReadOnly _diskOffset As Long
        ''' <summary>
        ''' Int32 because ReadBytes takes an Int32 count; the constructor rejects larger sizes.
        ''' </summary>
        Private ReadOnly _size As Integer
        Private ReadOnly _name As String
        Private ReadOnly _compressionFlag As CompressionFlag

        Private _diskData As Byte()


        Public Sub New(fileInfo As System.IO.FileInfo, diskOffset As Long, size As Long, name As String, compressionFlag As CompressionFlag)
            If fileInfo Is Nothing Then Throw New ArgumentNullException("fileInfo")
            If size > Int32.MaxValue Then Throw New InvalidOperationException($"DiskData block max size is {Int32.MaxValue}")

            _fileInfo = fileInfo
            _diskOffset = diskOffset
            _size = size
            _name = name
            _compressionFlag = compressionFlag
        End Sub


        Public ReadOnly Property Name As String Implements IReadOnlyDataBlock.Name
            Get
                Return _name
            End Get
        End Property

        Public ReadOnly Property DiskSize As Long Implements IReadOnlyDataBlock.DiskSize
            Get
                Return _size
            End Get
        End Property


        ''' <summary>
        ''' Returns the same cached file bytes as GetUncompressedData, since this storage never
        ''' decompresses.
        ''' </summary>
        Public Function GetDiskData() As Byte() Implements IReadOnlyDataBlock.GetDiskData
            Return GetUncompressedData()
        End Function

        Public Function GetUncompressedData() As Byte() Implements IReadOnlyDataBlock.GetUncompressedData
            If (_diskData Is Nothing) Then
                ' The file is opened only for this load and closed right after, with read sharing,
                ' so nothing stays open between calls.
                Using fileStream As New System.IO.FileStream(_fileInfo.FullName, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.Read)
                    fileStream.Seek(_diskOffset, System.IO.SeekOrigin.Begin)
                    Using reader As New System.IO.BinaryReader(fileStream, UConstants.BinaryReaderEncoding, False)
                        ' ReadBytes returns fewer bytes if the file ends before the region does,
                        ' so the cache can be shorter than DiskSize.
                        _diskData = reader.ReadBytes(_size)
                    End Using
                End Using
            End If

            ' Cached until ClearData; each call returns the same array.
            Return _diskData
        End Function

        Public Sub ClearData() Implements IReadOnlyDataBlock.ClearData
            _diskData = Nothing
        End Sub

    End Class


    ''' <summary>
    ''' Read-only block lazy-loading uncompressed data from a disk block. 
    ''' </summary>
    Public Class ReadOnlyUncompressedDataBlock : Implements IReadOnlyDataBlock

        Private ReadOnly _diskStorage As IReadOnlyDataBlock
        Private ReadOnly _compressionFlag As CompressionFlag
        Private ReadOnly _profile As IPackageProfile
        Private ReadOnly _uncompressedSize As Long
        Private ReadOnly _isDataChunk As Boolean


        Private _uncompressedData As Byte()


        Public Sub New(diskStorage As IReadOnlyDataBlock, uncompressedSize As Long, compressionFlag As CompressionFlag, profile As IPackageProfile, isDataChunk As Boolean)
            If diskStorage Is Nothing Then Throw New ArgumentNullException("diskStorage")

            _profile = profile
            _diskStorage = diskStorage
            _compressionFlag = compressionFlag
            _uncompressedSize = uncompressedSize
            _isDataChunk = isDataChunk
        End Sub


        Public ReadOnly Property Name As String Implements IReadOnlyDataBlock.Name
            Get
                Return _diskStorage.Name
            End Get
        End Property

        Public ReadOnly Property DiskSize As Long Implements IReadOnlyDataBlock.DiskSize
            Get
                Return _diskStorage.DiskSize
            End Get
        End Property

        Public Function GetDiskData() As Byte() Implements IReadOnlyDataBlock.GetDiskData
            ' The raw file bytes, still compressed for compressed blocks; reloaded from the file
            ' if decompression already cleared the inner cache.
            Return _diskStorage.GetUncompressedData()
        End Function

        Public Function GetUncompressedData() As Byte() Implements IReadOnlyDataBlock.GetUncompressedData
            If (_uncompressedData Is Nothing) Then
                If (_compressionFlag = CompressionFlag.None) Then
                    ' Bypass decompression algorithm for uncompressed blocks
                    _uncompressedData = _diskStorage.GetUncompressedData()
                Else
                    Dim diskData As Byte() = _diskStorage.GetUncompressedData()

                    ' Data chunks carry their own framing, which CompressedChunk parses; otherwise
                    ' the whole region is one compressed stream whose expected size is given.
                    If (_isDataChunk) Then
                        _uncompressedData = CompressedChunk.ReadUncompressedData(diskData, _profile, _compressionFlag)
                    Else
                        _uncompressedData = Compressor.Decompress(_compressionFlag, diskData, _uncompressedSize, _profile)
                    End If
                End If

                ' Once decompressed, we don't need the disk data anymore
                _diskStorage.ClearData()
            End If

            Return _uncompressedData
        End Function

        ''' <summary>
        ''' Clearing both caches means the next request rereads the file and decompresses again.
        ''' </summary>
        Public Sub ClearData() Implements IReadOnlyDataBlock.ClearData
            _uncompressedData = Nothing
            _diskStorage.ClearData()
        End Sub

    End Class

End Namespace
