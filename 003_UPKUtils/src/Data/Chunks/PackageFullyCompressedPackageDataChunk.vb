Imports System.IO
Imports UPK.Utils.Compressions
Imports UPK.Utils.IO
Imports UPK.Utils.PackageProfiles

Namespace Data.Chunks
    ''' <summary>
    ''' Represents the whole decompressed package file as it was contained in one
    ''' large compressed chunk. The first xx bytes represent the unchunked headers
    ''' just like in an uncompressed file, and there is a single chunk definition
    ''' covering the rest of it ie. From the end of the last header up to the end 
    ''' of the uncompressed file
    ''' </summary>
    ''' <remarks>Once data is appended or inserted to this chunk we will rewrite the
    ''' disk data of the chunk as if the package was recompressed in chunks. This will 
    ''' make resolution of the compression flags a bit more complicated when rewriting
    ''' and reading the header but we can just use special cases for compressed archives
    '''- read mode is trivial and that's the critical path.</remarks>
    Public Class PackageFullyCompressedPackageDataChunk
        Inherits CompressedDataChunkBase

        Private ReadOnly _fileInfo As FileInfo
        Private ReadOnly _storageName As String
        Private _compressionFlag As CompressionFlag
        Private _uncompressedDataRange As IDataRange

        Public Sub New(ByVal fileInfo As FileInfo, ByVal header As FCompressedChunkHeader, _
                       ByVal compressionFlag As CompressionFlag, ByVal profile As IPackageProfile)
            If fileInfo Is Nothing Then Throw New ArgumentNullException(NameOf(fileInfo))

            _fileInfo = fileInfo
            _header = header
            _compressionFlag = compressionFlag
            _storageName = "Compressed chunk"
            _blockFactory = New PackageBlockFactory(_fileInfo, profile, compressionFlag, _storageName)


            ' Blocks are built from the single header, starting at offset 0 on both the disk and
            ' the uncompressed side, because this chunk always begins at the start of the file.
            Initalize(_blockFactory.GetBlocks(header, 0, 0, Nothing))


            ' The disk range starts at 0 and covers the header's own serialized size plus the
            ' total compressed size of all its blocks.
            InitDiskDataRange(0, header.GetCalculatedLocalDataSize(profile) + header.Sum.DiskSize)
            ' The uncompressed range covers the whole file from 0. For example, a header total of
            ' 1000 bytes gives the range 0..999.
            _uncompressedDataRange = DataRange.FromSize(0, header.Sum.UncompressedSize)
        End Sub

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
                Return String.Concat(_storageName, _storageNameSuffix)
            End Get
        End Property

        Protected Overrides Sub ReadData(ByVal reader As Readers.IUBinaryReader, ByVal profile As IPackageProfile)
            ' Do nothing, header has already been read
        End Sub

        ' The definitions cover the whole uncompressed file, if we shift them left or
        ' right we will create a gap in the uncompressed data
        Protected Overrides Sub ShiftDefinitionUncompressedOffset(ByVal shiftOffset As Long)
            If shiftOffset <> 0 Then Throw New InvalidOperationException(String.Format("FullyCompressedPackageDataChunk cannot be shifted by {0} as it always starts at the start of the file", shiftOffset))
        End Sub

        ' The definitions cover the whole uncompressed file, if we shift them left or
        ' right we will create a gap in the disk data
        Protected Overrides Sub ShiftDefinitionDiskOffset(ByVal shiftOffset As Long)
            If shiftOffset <> 0 Then Throw New InvalidOperationException(String.Format("FullyCompressedPackageDataChunk cannot be shifted by {0} as it always starts at the start of the file", shiftOffset))
        End Sub

        Protected Overrides Sub OnDataAppened(ByVal uncompressedSizeIncrement As Integer)
            ' This is rebuilt from the header total rather than by adding
            ' uncompressedSizeIncrement, so the range always starts at 0 and matches whatever the
            ' header sum now holds.
            _uncompressedDataRange = DataRange.FromSize(0, _header.Sum.UncompressedSize)
        End Sub

        Protected Overrides Sub OnShiftDiskOffset(ByVal shiftOffset As Long)
            ' ShiftDiskOffset returns early on a zero shift, so this only runs for a real shift,
            ' and any real shift throws.
            Throw New InvalidOperationException("Fully compressed package data chunk cannot be shifted")
        End Sub
    End Class


End Namespace
