' A compressed chunk stored in a package file, tied to the FCompressedChunkDefinition that records
' its disk and uncompressed ranges. The first constructor prepares a chunk to be read, and
' ReadData then reads the header, checks it against the definition and creates the blocks. The
' second builds a new chunk from a supplied header and per-block uncompressed data. Size changes
' made by the base class are copied into the definition through OnDataAppened and
' OnDiskSizeUpdated, keeping the two in step.
Imports System.IO
Imports UPK.Utils.Compressions
Imports UPK.Utils.Core
Imports UPK.Utils.IO
Imports UPK.Utils.IO.Readers

Namespace Data.Chunks

    ''' <summary>
    ''' A package file compressed data chunk
    ''' </summary>
    Public Class PackageCompressedDataChunk
        Inherits CompressedDataChunkBase

        Private ReadOnly _fileInfo As FileInfo
        Private ReadOnly _profile As PackageProfiles.IPackageProfile
        Private ReadOnly _definition As FCompressedChunkDefinition
        Private ReadOnly _compressionFlag As CompressionFlag
        Private ReadOnly _storageName As String

        ''' <summary>
        ''' Instanciates a new data chunk from a <see cref="FCompressedChunkDefinition"/>
        ''' </summary>
        ''' <param name="fileInfo"></param>
        ''' <param name="definition"></param>
        ''' <param name="compressionFlag"></param>
        ''' <param name="storageName"></param>
        ''' <param name="profile"></param>
        Public Sub New(
                    fileInfo As FileInfo,
                    definition As FCompressedChunkDefinition,
                    compressionFlag As CompressionFlag,
                    storageName As String,
                    profile As PackageProfiles.IPackageProfile
                    )
            If fileInfo Is Nothing Then Throw New ArgumentNullException(NameOf(fileInfo))
            If definition Is Nothing Then Throw New ArgumentNullException(NameOf(definition))
            Me._fileInfo = fileInfo
            Me._profile = profile
            Me._storageName = storageName
            Me._definition = definition
            Me._compressionFlag = compressionFlag
            ' Created here so both constructors and the later ReadData build blocks with the same
            ' file, profile, flag and name.
            Me._blockFactory = New PackageBlockFactory(fileInfo, profile, compressionFlag, Me._storageName)

            'Initalize the definition
            Me.InitDiskDataRange(definition.DiskDataRange.Offset, definition.DiskDataRange.Size)
        End Sub

        ''' <summary>
        ''' Instanciates a new compressed chunk from uncompressed data
        ''' </summary>
        ''' <param name="fileInfo"></param>
        ''' <param name="definition"></param>
        ''' <param name="header"></param>
        ''' <param name="compressionFlag"></param>
        ''' <param name="storageName"></param>
        ''' <param name="uncompDataBlocks"></param>
        ''' <param name="profile"></param>
        Public Sub New(
                    fileInfo As FileInfo,
                    definition As FCompressedChunkDefinition,
                    header As FCompressedChunkHeader,
                    compressionFlag As CompressionFlag,
                    storageName As String,
                    uncompDataBlocks As IEnumerable(Of Byte()),
                    profile As PackageProfiles.IPackageProfile
                    )
            Me.New(fileInfo, definition, compressionFlag, storageName, profile)
            If header Is Nothing Then Throw New ArgumentNullException(NameOf(header))
            If uncompDataBlocks Is Nothing Then Throw New ArgumentNullException(NameOf(uncompDataBlocks))
            ' One buffer is needed per header entry, because the factory pairs them by position.
            If uncompDataBlocks.Count <> header.Blocks.Count Then
                Throw New InvalidOperationException($"Invalid uncompressed data count {uncompDataBlocks.Count}, expected {header.Blocks.Count}")
            End If

            Me._fileInfo = fileInfo
            ' Replaces the empty header from the base so the blocks are laid out from the supplied
            ' entries.
            Me._header = header

            'Create the blocks
            Me.Initalize(Me._blockFactory.GetBlocks(header, definition, uncompDataBlocks))

            Me._storageNameSuffix = " (New chunk)"
        End Sub

        Public Overrides ReadOnly Property UncompressedDataRange As IDataRange
            Get
                Return Me._definition.UncompressedDataRange
            End Get
        End Property

        Public Overrides ReadOnly Property CompressionFlag As CompressionFlag
            Get
                Return Me._compressionFlag
            End Get
        End Property

        Public Overrides ReadOnly Property StorageName As String
            Get
                ' The suffix marks new or extended chunks and is unset otherwise.
                Return Me._storageName & Me._storageNameSuffix
            End Get
        End Property

        Protected Overrides Sub OnDataAppened(uncompressedSizeIncrement As Integer)
            ' Called by the base after inserts and appends, so the definition's uncompressed size
            ' grows by the same amount as the header sum.
            Me._definition.UncompressedDataRange.Size += uncompressedSizeIncrement
        End Sub

        Protected Overrides Sub ReadData(reader As IUBinaryReader, profile As PackageProfiles.IPackageProfile)
            ' The reader must be at the chunk's disk offset before the header is read.
            Validation.ValidateReaderPos(Me.GetType, reader.Position, Me.DiskDataRange.Offset, True)
            Dim startPos = reader.Position
            Me._header.Read(reader, profile)
            ' The definition's disk size must equal the header size plus the block disk sum, and
            ' its uncompressed size must equal the header's uncompressed sum; e.g. a 1100 byte
            ' definition against a 48 byte header and a 1000 byte sum fails with Diff=-52B.
            Dim calcuatedLocalSize = Me._header.GetCalculatedLocalDataSize(profile) + Me._header.Sum.DiskSize
            If Me._definition.DiskDataRange.Size <> calcuatedLocalSize Then
                Throw New InvalidOperationException($"Incorrect compressed chunk header disk size {calcuatedLocalSize}B, expected {Me._definition.DiskDataRange.Size}B, Diff={calcuatedLocalSize - Me._definition.DiskDataRange.Size}B")
            ElseIf Me._definition.UncompressedDataRange.Size <> Me._header.Sum.UncompressedSize Then
                Throw New InvalidOperationException($"Incorrect compressed chunk header uncompressed size {Me._header.Sum.UncompressedSize}B, expected {Me._definition.UncompressedDataRange.Size}B, Diff={Me._header.Sum.UncompressedSize - Me._definition.UncompressedDataRange.Size}B")
            End If

            'Init the data blocks
            Me.Initalize(Me._blockFactory.GetBlocks(Me._header, Me._definition))
        End Sub

        ''' <summary>
        ''' Moves the definition's uncompressed range using the profile stored at construction.
        ''' </summary>
        Protected Overrides Sub ShiftDefinitionUncompressedOffset(shiftOffset As Long)
            Me._definition.UncompressedDataRange.ShiftLocalOffsets(shiftOffset, Me._profile)
        End Sub

        Protected Overrides Sub ShiftDefinitionDiskOffset(shiftOffset As Long)
            Me._definition.DiskDataRange.ShiftLocalOffsets(shiftOffset, Me._profile)
        End Sub

        ''' <summary>
        ''' The definition grows by every disk change, including the header growth that the base
        ''' keeps out of its block sum, since ReadData checks the definition's disk size as header
        ''' plus blocks.
        ''' </summary>
        Protected Overrides Sub OnDiskSizeUpdated(oldSize As Long, newSize As Long, increment As Long)
            MyBase.OnDiskSizeUpdated(oldSize, newSize, increment)
            Me._definition.DiskDataRange.Size += increment
        End Sub
    End Class

End Namespace
