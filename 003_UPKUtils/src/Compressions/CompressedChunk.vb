Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.PackageProfiles

Namespace Compressions
    ''' <summary>
    ''' Builds and reads a compressed chunk, which is a header listing each block's sizes followed
    ''' by each block's stored bytes. Create splits the input into blocks using a block size of
    ''' 131072 and compresses each block on its own, or keeps it raw when the flag is None, then
    ''' builds the header from the per-block sizes. CreateDiskData serializes such a chunk into a
    ''' byte array sized by GetCompressedSize. ReadUncompressedData reverses the process by reading
    ''' the header, then reading and decompressing each block in header order and appending the
    ''' results.
    ''' </summary>
    Public Class CompressedChunk

        Private _Header As FCompressedChunkHeader
        ''' <summary>
        ''' One byte array per block, in the same order as the header's block list; WriteData emits
        ''' them in that order right after the header.
        ''' </summary>
        Private _CompressedDataBlocks As IEnumerable(Of Byte())

        ''' <summary>
        ''' Private, so chunks come only from Create, which builds the header and the block data
        ''' together.
        ''' </summary>
        Private Sub New(header As FCompressedChunkHeader, compressedDataBlocks As IEnumerable(Of Byte()))

            If header Is Nothing Then Throw New ArgumentNullException(NameOf(header))
            If compressedDataBlocks Is Nothing Then Throw New ArgumentNullException(NameOf(compressedDataBlocks))

            _Header = header
            _CompressedDataBlocks = compressedDataBlocks

        End Sub

        Public ReadOnly Property Header As FCompressedChunkHeader
            Get
                Return _Header
            End Get
        End Property


        Public ReadOnly Property CompressedDataBlocks As IEnumerable(Of Byte())
            Get
                Return _CompressedDataBlocks
            End Get
        End Property

        Public ReadOnly Property UncompressedSize As Long
            Get
                Return Header.Sum.UncompressedSize
            End Get
        End Property

        Public Function GetCompressedSize(profile As IPackageProfile) As Long

            Return Header.Sum.DiskSize + Header.GetCalculatedLocalDataSize(profile)

        End Function

        Public Sub WriteData(writer As IUBinaryWriter, profile As IPackageProfile)

            Header.Write(writer, profile)

            For Each block In CompressedDataBlocks

                writer.WriteBytes(block)

            Next

        End Sub

        Public Shared Function CreateDiskData(uncompressedData As Byte(),
                                              profile As IPackageProfile,
                                              compressionFlag As CompressionFlag) As Byte()

            Dim chunk = Create(uncompressedData, profile, compressionFlag)


            ' A MemoryStream over a fixed array cannot grow, so GetCompressedSize must equal the
            ' bytes WriteData produces; a larger write throws and a smaller one leaves trailing
            ' zeros.
            Dim rawData As Byte() = ByteArrays.Create(chunk.GetCompressedSize(profile))

            ' Write the compressed chunk to memory
            Using ms = New System.IO.MemoryStream(rawData)

                ' Chunk data uses the profile's endianness, unlike the little-endian export file
                ' format.
                Using writer = New IO.Writers.UUncompressedBinaryWriter(
                                        ms,
                                        IO.DataRange.FromSize(0, 0),
                                        profile.Id.Endianness)

                    chunk.WriteData(writer, profile)

                End Using

            End Using

            Return rawData

        End Function

        Public Shared Function Create(uncompressedData As Byte(),
                                      profile As IPackageProfile,
                                      compressionFlag As CompressionFlag) As CompressedChunk

            ' Split uncompressed data into chunk-sized blocks that are than compressed individually.
            Dim uncompressedBlocks = Compressor.SplitUncompressedData(uncompressedData, 131072, Nothing)

            Dim compressedBlocks = New List(Of FCompressedChunkBlock)()
            Dim blocksCompressedData = New List(Of Byte())()

            ' Compress each block individually
            For Each uncompressedBlock In uncompressedBlocks

                Dim uncompSize = uncompressedBlock.Count()

                Dim compressedData() As Byte = {}

                ' With CompressionFlag.None the block's bytes are stored as they are, so its
                ' stored and uncompressed sizes are equal.
                If compressionFlag = CompressionFlag.None Then

                    compressedData = uncompressedBlock

                Else

                    compressedData = Compressor.Compress(compressionFlag, uncompressedBlock, profile)

                End If

                blocksCompressedData.Add(compressedData)
                ' Records the block's stored length next to its original length, taken before
                ' compression.
                Dim compressedBlock = FCompressedChunkBlock.Create(compressedData.Count(), uncompSize)
                compressedBlocks.Add(compressedBlock)

            Next

            ' The header gets the same 131072 value used for splitting, so the two must be kept in
            ' step.
            Dim chunkHeader = FCompressedChunkHeader.Create(compressedBlocks,
                                                            profile,
                                                            131072)

            Return New CompressedChunk(chunkHeader, blocksCompressedData)

        End Function

        Public Shared Function ReadUncompressedData(diskData As Byte(),
                                                    profile As IPackageProfile,
                                                    compressionFlag As CompressionFlag) As Byte()

            ' Wraps the disk bytes in a reader starting at offset 0 with the profile's endianness
            ' and delegates; the reader is disposed once the result is returned.
            Using reader As IUBinaryReader = New UUncompressedBinaryReader(diskData, 0, profile.Id.Endianness)

                Return ReadUncompressedData(reader, profile, compressionFlag)

            End Using

        End Function

        Public Shared Function ReadUncompressedData(reader As IUBinaryReader,
                                                    profile As IPackageProfile,
                                                    compressionFlag As CompressionFlag) As Byte()

            Dim compressedBlockHeader As FCompressedChunkHeader
            compressedBlockHeader = New FCompressedChunkHeader()
            ' The header must come first, since it tells how many blocks follow and how many bytes
            ' each one occupies.
            compressedBlockHeader.Read(reader, profile)

            Dim data() As Byte = {}

            For i As Integer = 0 To compressedBlockHeader.Blocks.Count - 1

                Dim compressedBlock As FCompressedChunkBlock = compressedBlockHeader.Blocks(i)
                ' Consumes exactly DiskSize bytes per block, so the reader ends just past the last
                ' block.
                Dim compressedData() As Byte = reader.ReadBytes(compressedBlock.DiskSize)

                ' The flag is passed through even when it is None; unlike Create, this path has no
                ' separate branch for raw blocks.
                Dim decompressedData() As Byte = Compressor.Decompress(compressionFlag,
                                                                       compressedData,
                                                                       compressedBlock.UncompressedSize,
                                                                       profile)

                ' Each block's output is appended after the previous ones, giving the original
                ' data in header order; with no blocks the empty array is returned.
                data = data.Concat(decompressedData).ToArray()


            Next

            Return data

        End Function

    End Class
End Namespace
