' Holds one mip's record from a texture pack mapping file: compression, byte offset and size in a
' TFC file, element count and pixel dimensions. Read and Write move that record in a layout chosen
' by the mapping-file version given at construction, so both must run with the same version. Once
' loaded, the entry can pull its bytes from the TFC file and convert them to DDS data, or
' recompress them for a package. It can also describe them as an FTexture2DMipMap pointing either
' into the external file or into local package data. Create builds an entry from newly registered
' TFC data instead of from a file.
Imports UPK.Utils.Adapters
Imports UPK.Utils.Adapters.Objects.Textures
Imports UPK.Utils.Compressions
Imports UPK.Utils.Core
Imports UPK.Utils.GameProfiles
Imports UPK.Utils.Images
Imports UPK.Utils.Images.Converters
Imports UPK.Utils.IO
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.PackageProfiles
Imports UPK.Utils.TexturePacks.TFCs

Namespace TexturePacks
    'Texture2DMipMap in TextureCache 'tfc files' - A TFC is just a store for Mips. Mainly their purpose is to hold any mips which are stripped
    Public Class FMipEntry
        Implements IMipmap

        ''' <summary>
        ''' Mapping-file version; it is only compared against MappingFile.LegacyVersion, which
        ''' decides which fields the record holds.
        ''' </summary>
        Private ReadOnly _version As Integer

        'Values in mappingfile might differ from actual data if recompressed
        Public Overrides Function ToString() As String
            Return String.Format("{0}x{1} compression {2}, uncomp size: {3}, comp size: {4}", Me._sizeX, Me._sizeY,
                                 Me._compression, Me._elementCount, Me._sizeOnDisk)
        End Function

        ''' <summary>
        ''' Legacy records store no compression, so defaulCompression stays in force for them;
        ''' FTextureEntry passes LZO for TFC mips and None for local mips.
        ''' </summary>
        Public Sub New(version As Integer, defaulCompression As CompressionFlag)
            Me._version = version
            Me._compression = defaulCompression
        End Sub

        Public ReadOnly Property SizeX As UInt32 Implements IMipmap.SizeX
            Get
                Return Me._sizeX
            End Get
        End Property
        Public ReadOnly Property SizeY As UInt32 Implements IMipmap.SizeY
            Get
                Return Me._sizeY
            End Get
        End Property
        Public ReadOnly Property Compression As CompressionFlag
            Get
                Return Me._compression
            End Get
        End Property
        Private _compression As CompressionFlag
        Private _sizeX As UInt32
        Private _sizeY As UInt32
        Private _offsetOnDisk As Int64
        Private _sizeOnDisk As Int32
        Private _elementCount As Int32

        Public Sub Read(reader As IUBinaryReader)
            ' Non-legacy layout is compression, offset, size on disk, element count, width and
            ' height, six 4-byte values. Legacy uncompressed is offset, element count, width and
            ' height, with size on disk taken equal to element count. Legacy compressed is offset,
            ' size, count, width and height.
            If Me._version <> MappingFile.LegacyVersion Then
                Me._compression = CType(reader.ReadInt32, CompressionFlag)
            End If
            Me._offsetOnDisk = reader.ReadInt32
            If Me._version = MappingFile.LegacyVersion AndAlso Me._compression = CompressionFlag.None Then
                Me._elementCount = reader.ReadInt32()
                Me._sizeOnDisk = Me._elementCount
            Else
                Me._sizeOnDisk = reader.ReadInt32
                Me._elementCount = reader.ReadInt32
            End If
            Me._sizeX = reader.ReadUInt32
            Me._sizeY = reader.ReadUInt32
        End Sub

        ''' <summary>
        ''' Must mirror Read field for field and use the same version, otherwise every later record
        ''' in the file is read from the wrong position.
        ''' </summary>
        Public Sub Write(writer As IUBinaryWriter)
            If Me._version <> MappingFile.LegacyVersion Then
                writer.WriteInt32(CType(Me._compression, Int32))
            End If
            writer.WriteUInt32(Me._offsetOnDisk)
            If Me._version = MappingFile.LegacyVersion AndAlso Me._compression = CompressionFlag.None Then
                writer.WriteInt32(Me._elementCount)
            Else
                writer.WriteInt32(Me._sizeOnDisk)
                writer.WriteInt32(Me._elementCount)
            End If
            writer.WriteUInt32(Me._sizeX)
            writer.WriteUInt32(Me._sizeY)
        End Sub

        ''' <summary>
        ''' Returns converted uncompressed data
        ''' </summary>
        ''' <param name="tfc"></param>
        ''' <param name="profile"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetDDSImageData(tfc As System.IO.FileInfo, profile As IPackageProfile,
                                        converter As IPixelFormatConverter) As Byte()
            Dim diskData As Byte() = GetRawImageData(tfc, profile)
            Return converter.ToDDSImageData(Me.SizeX, Me.SizeY, diskData)
        End Function

        ''' <summary>
        ''' Opens its own reader at offset 0 of the TFC file with the profile's endianness and seeks
        ''' to the stored offset. An uncompressed mip reads exactly sizeOnDisk bytes and a
        ''' compressed one is expanded through CompressedChunk. A compressed mip with size 0 returns
        ''' an empty array.
        ''' </summary>
        Private Function GetRawImageData(tfc As System.IO.FileInfo, profile As IPackageProfile) As Byte()
            Dim data As Byte() = {}
            Using reader As New UUncompressedBinaryReader(tfc, 0, profile.Id.Endianness)
                reader.Seek(Me._offsetOnDisk, System.IO.SeekOrigin.Begin)
                If Me._compression = CompressionFlag.None Then
                    data = reader.ReadBytes(Me._sizeOnDisk)
                Else
                    If Me._sizeOnDisk > 0 Then
                        data = CompressedChunk.ReadUncompressedData(reader, profile, Me._compression)
                    End If
                End If
            End Using
            Return data
        End Function

        ''' <summary>
        ''' Creates <see cref="FTexture2DMipMap"/> which points to another storage file.
        ''' </summary>
        ''' <param name="profile"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetExternalTexture2DMipMap(profile As IPackageProfile) As FTexture2DMipMap
            Dim bulkData As FByteBulkData = FByteBulkData.Create(Me._compression, Me._offsetOnDisk, Me._sizeOnDisk,
                                                                 Me._elementCount, True, False, profile)
            ' Mips in external files don't use inlining.
            Return New FTexture2DMipMap(bulkData, Me._sizeX, Me._sizeY, profile)
        End Function

        ''' <summary>
        ''' Returns raw image data with same <see cref="CompressionFlag"/> as has been set on local texture.
        ''' Ignores if tfc has been changed, since then the layout changes on disk too.
        ''' </summary>
        ''' <param name="reader"></param>
        ''' <param name="profile"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetDiskData(reader As IUBinaryReader,
                                    profile As IPackageProfile,
                                    compression As CompressionFlag) As Byte()
            Dim diskData() As Byte = {}
            'we only use one compression per mod
            Dim newCompression As CompressionFlag = profile.GetRecompressionMethod(compression)
            ' Worked cases: stored LZO with target LZO returns the stored bytes untouched; stored
            ' LZO with target None returns decompressed bytes; stored None with target LZO reads
            ' raw bytes, then compresses them; two different compressions decompress, then
            ' recompress.
            Dim needsCompressionUpdate As Boolean = (Me._compression <> newCompression)
            ' The caller owns reader, and this method positions it itself, so the reader's earlier
            ' position does not matter.
            reader.Seek(Me._offsetOnDisk, System.IO.SeekOrigin.Begin)
            If needsCompressionUpdate AndAlso Me._compression <> CompressionFlag.None Then
                diskData = CompressedChunk.ReadUncompressedData(reader, profile, Me._compression)
            ElseIf Me._sizeOnDisk > 0 Then
                diskData = reader.ReadBytes(Me._sizeOnDisk)
            End If
            If needsCompressionUpdate AndAlso newCompression <> CompressionFlag.None Then
                diskData = CompressedChunk.CreateDiskData(diskData, profile, newCompression)
            End If
            Return diskData
        End Function


        ''' <summary>
        ''' Creates <see cref="FTexture2DMipMap"/> layout which points to internal package data.
        ''' </summary>
        ''' <param name="diskData"></param>
        ''' <param name="mipOffset"></param>
        ''' <param name="profile"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetLocalTexture2DMipMap(diskData As Byte(), mipOffset As Int64, profile As IPackageProfile,
                                                compression As CompressionFlag) As FTexture2DMipMap
            Dim bulkData As FByteBulkData
            ' An empty XBox360 mip skips the offset check below and gets an empty child storage
            ' instead of a data block.
            If diskData.Length = 0 AndAlso profile.Id.Platform = Platforms.XBox360 Then
                'ME3 allows empty XBox360 mips
                bulkData = FByteBulkData.CreateEmptyXBox360ChildStorage(UInt32.MaxValue, profile)
            Else
                bulkData = FByteBulkData.Create(compression, mipOffset, diskData, Me._elementCount, False, False, profile)
                ' Cross-checks the bulk data layout. With mipOffset 1000 and 500 bytes of disk
                ' data, if GetCalculatedLocalDataSize returns 516 then BulkDataOnDisk.Offset must
                ' be 1016, since 1000 + 516 = 1016 + 500. Any other value throws and reports the
                ' difference.
                Dim expectedMipOffsetAfterDiskData As Int64 = mipOffset + bulkData.GetCalculatedLocalDataSize(profile)
                Dim actualMipOffsetAfterDiskData As Int64 = bulkData.BulkDataOnDisk.Offset + diskData.Count
                If expectedMipOffsetAfterDiskData <> actualMipOffsetAfterDiskData Then
                    Throw New InvalidOperationException(
                        String.Format(
                            "Wrong offset set on BulkDataOnDisk. Expected {0}, actual {1}. Diff is {2}",
                            expectedMipOffsetAfterDiskData,
                            actualMipOffsetAfterDiskData,
                            actualMipOffsetAfterDiskData - expectedMipOffsetAfterDiskData))
                End If
            End If
            Return New FTexture2DMipMap(bulkData, Me._sizeX, Me._sizeY, profile)
        End Function

        Public Shared Function Create(tfcMipData As TFCMipData, version As Integer) As FMipEntry
            Dim entry As New FMipEntry(version, tfcMipData.Data.CompressionFlag)
            entry._offsetOnDisk = tfcMipData.Data.BulkDataOnDisk.Offset
            entry._sizeOnDisk = tfcMipData.Data.BulkDataOnDisk.Size
            entry._elementCount = tfcMipData.Data.ElementCount
            entry._sizeX = tfcMipData.SizeX
            entry._sizeY = tfcMipData.SizeY
            ' A zero width or height throws, so every entry made here has a non-zero width and
            ' height; compression is taken from the registered data's own flag.
            If entry._sizeX = 0 OrElse entry._sizeY = 0 Then
                Throw New InvalidOperationException("Attempting to create null mip entry for TFC file")
            End If
            Return entry
        End Function


    End Class
End Namespace
