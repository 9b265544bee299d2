' Usage: Texture2D exports for TestPackageBuilder (shipped profile, Dishonored PC 801/30), written with the library's own
' writers (FByteBulkData.Create, FTexture2DMipMap.Write); tagged properties SizeX, SizeY, Format (EPixelFormat byte), and
' TextureFileCacheName when mips sit in a .tfc file.
'   Dim mips = SeededMips(UPixelFormat.PF_DXT1, 16, 8, 3, seed)     ' 16x8, 8x4, 4x2 (one block) of distinct bytes
'   Dim tiles = BlockMips(UPixelFormat.PF_DXT5, 16, 8, 3, rows)     ' block formats only: the known DDSTests block repeated
'   builder.AddTexture("Tex1", UPixelFormat.PF_DXT1, mips)          ' 16x8 (default size), all mips in the package
'   builder.AddTexture("Tex2", UPixelFormat.PF_DXT1, mips, tfc:=NewTFC(folder, "Textures"), externalCount:=2)
'   builder.AddTexture("Tex3", UPixelFormat.PF_DXT1, mips, tfc:=New TFCFile With {.Offsets = offsets}) ' first mips at these offsets of another package
' Mip i is (SizeX >> i) x (SizeY >> i); Nothing as a mip's data writes an empty (unused) mip. TFC mips are LZO chunks
' appended to the .tfc file.
Imports UPK.Utils.Adapters.Objects.Textures
Imports UPK.Utils.Compressions
Imports UPK.Utils.Core
Imports UPK.Utils.Images.Converters
Imports UPK.Utils.IO
Imports UPK.Utils.IO.Writers

Public Module TestTextures

    ''' <summary>A .tfc file the textures of one package append their external mips to.</summary>
    Public Class TFCFile
        Public Property Name As String
        Public Property FilePath As String
        ''' <summary>Instead of a .tfc file: the offsets of the first mips in another package (no cache name, nothing appended).</summary>
        Public Property Offsets As Long()
    End Class

    Public Function NewTFC(folder As String, name As String) As TFCFile
        Return New TFCFile With {.Name = name, .FilePath = Path.Combine(folder, name & UPK.Utils.UConstants.TFCExtension)}
    End Function

    ''' <summary>count mips halving from sizeX x sizeY, each made of the known 4x4 block of the format (DDSTests).</summary>
    Public Function BlockMips(format As UPixelFormat, sizeX As Integer, sizeY As Integer, count As Integer, Optional ByRef rows As Byte()() = Nothing) As Byte()()
        Dim block = DDSTests.KnownBlock(format, rows)
        Dim info = PixelFormatInfo.Create(format)
        Return Enumerable.Range(0, count).Select(Function(i)
                                                     Dim blocks = info.GetImageDataSize(New Coords(Math.Max(4, sizeX >> i), Math.Max(4, sizeY >> i))) \ block.Length
                                                     Return Enumerable.Repeat(block, blocks).SelectMany(Function(x) x).ToArray()
                                                 End Function).ToArray()
    End Function

    ''' <summary>count mips of distinct bytes (seeded), halving from sizeX x sizeY.</summary>
    Public Function SeededMips(format As UPixelFormat, sizeX As Integer, sizeY As Integer, count As Integer, seed As Integer) As Byte()()
        Dim info = PixelFormatInfo.Create(format)
        Return Enumerable.Range(0, count).Select(Function(i) Enumerable.Range(0, info.GetImageDataSize(New Coords(Math.Max(info.BlockSizeX, sizeX >> i), Math.Max(info.BlockSizeY, sizeY >> i)))) _
                                                     .Select(Function(index) CByte((index * 31 + i * 7 + seed) And &HFF)).ToArray()).ToArray()
    End Function

    ''' <summary>Adds a Texture2D export: mips(0) is sizeX x sizeY; the first externalCount mips go to the tfc file.</summary>
    <Extension>
    Public Function AddTexture(builder As TestPackageBuilder, name As String, format As UPixelFormat, mips As Byte()(), Optional sizeX As Integer = 16, Optional sizeY As Integer = 8,
                               Optional tfc As TFCFile = Nothing, Optional externalCount As Integer = 0, Optional group As Integer = 0) As Integer
        Dim profile = builder.Profile
        Dim tags As New List(Of Byte()) From {builder.IntProperty("SizeX", sizeX), builder.IntProperty("SizeY", sizeY), builder.ByteProperty("Format", "EPixelFormat", format.ToString())}
        ' External mips: LZO chunks appended to the tfc file once, their place recorded for the bulk headers.
        Dim external As New List(Of Tuple(Of Long, Integer))
        If tfc?.Offsets IsNot Nothing Then
            external.AddRange(tfc.Offsets.Select(Function(offset, i) Tuple.Create(offset, mips(i).Length)))
        ElseIf tfc IsNot Nothing Then
            tags.Add(builder.NameProperty("TextureFileCacheName", tfc.Name))
            For i = 0 To externalCount - 1
                Dim disk = CompressedChunk.CreateDiskData(mips(i), profile, CompressionFlag.LZO)
                Dim offset = If(File.Exists(tfc.FilePath), New FileInfo(tfc.FilePath).Length, 0L)
                Using cacheStream As New FileStream(tfc.FilePath, FileMode.Append)
                    cacheStream.Write(disk, 0, disk.Length)
                End Using
                external.Add(Tuple.Create(offset, disk.Length))
            Next
        End If
        Dim properties = builder.Properties(tags.ToArray())
        Return builder.AddExport("Texture2D", name, Function(objectOffset)
                                                        Dim stream As New MemoryStream()
                                                        Using writer As New UUncompressedBinaryWriter(stream, DataRange.FromSize(0, 0), profile.Id.Endianness)
                                                            writer.WriteBytes(properties)
                                                            ' source art: empty local bulk data
                                                            FByteBulkData.Create(CompressionFlag.None, objectOffset + stream.Length, New Byte() {}, 0, False, False, profile).Write(writer, profile)
                                                            writer.WriteInt32(mips.Length)
                                                            For i = 0 To mips.Length - 1
                                                                Dim bulk As FByteBulkData
                                                                If i < external.Count Then
                                                                    bulk = FByteBulkData.Create(If(tfc.Offsets Is Nothing, CompressionFlag.LZO, CompressionFlag.None), external(i).Item1, external(i).Item2, mips(i).Length, True, False, profile)
                                                                ElseIf mips(i) Is Nothing Then
                                                                    bulk = FByteBulkData.Create(CompressionFlag.None, objectOffset + stream.Length, New Byte() {}, 0, False, True, profile)
                                                                Else
                                                                    bulk = FByteBulkData.Create(CompressionFlag.None, objectOffset + stream.Length, mips(i), mips(i).Length, False, False, profile)
                                                                End If
                                                                Dim mip As New FTexture2DMipMap(bulk, CUInt(Math.Max(1, sizeX >> i)), CUInt(Math.Max(1, sizeY >> i)), profile)
                                                                mip.Write(writer, profile)
                                                            Next
                                                            writer.WriteNullBytes(16) ' texture file cache guid
                                                        End Using
                                                        Return stream.ToArray()
                                                    End Function, group)
    End Function

End Module
