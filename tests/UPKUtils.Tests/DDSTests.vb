Imports UPK.Utils.Adapters.Objects.Textures
Imports UPK.Utils.Compressions
Imports UPK.Utils.GameProfiles
Imports UPK.Utils.Images
Imports UPK.Utils.Images.Converters
Imports UPK.Utils.PackageProfiles

''' <summary>
''' DDS files as the explorer writes and reads them (DXT.CreateDDS, DDSFile) and the pixel decoding
''' behind the texture preview (PixelFormatInfo converters, as TextureConverter.GetBitmap calls them).
''' </summary>
Public Class DDSTests
    Implements IDisposable

    Private ReadOnly _folder As DirectoryInfo = Directory.CreateTempSubdirectory("upk_dds_")

    Private Shared Function Profile(platform As Platforms) As IPackageProfile
        Return New PackageProfile(868, 0, platform, CompressionFlag.None)
    End Function

    Private Function WriteFile(name As String, data As Byte()) As FileInfo
        Dim written As New FileInfo(Path.Combine(_folder.FullName, name))
        File.WriteAllBytes(written.FullName, data)
        Return written
    End Function

    ''' <summary>
    ''' One 4x4 block of the format (16 pixels for A8R8G8B8 and G8), and the BGRA colour of each of its four pixel rows.
    ''' </summary>
    Public Shared Function KnownBlock(format As UPixelFormat, ByRef rows As Byte()()) As Byte()
        Dim red As Byte() = {0, 0, 255, 255}, blue As Byte() = {255, 0, 0, 255}
        Dim green As Byte() = {0, 255, 0, 255}, clearGreen As Byte() = {0, 255, 0, 0}
        ' DXT1 colours red (F800) and blue (001F) in 4-colour mode, row n uses index n
        Dim dxt1 As Byte() = {&H0, &HF8, &H1F, &H0, &H0, &H55, &HAA, &HFF}
        ' all-green colour block, as in DXT3/DXT5
        Dim greenColor As Byte() = {&HE0, &H7, 0, 0, 0, 0, 0, 0}
        Select Case format
            Case UPixelFormat.PF_DXT1
                rows = {red, blue, New Byte() {85, 0, 170, 255}, New Byte() {170, 0, 85, 255}}
                Return dxt1
            Case UPixelFormat.PF_DXT3
                ' explicit 4-bit alpha: rows 0-1 opaque, rows 2-3 transparent
                rows = {green, green, clearGreen, clearGreen}
                Return New Byte() {&HFF, &HFF, &HFF, &HFF, 0, 0, 0, 0}.Concat(greenColor).ToArray()
            Case UPixelFormat.PF_DXT5
                ' alpha 255/0, rows 0-1 index 0, rows 2-3 index 1
                rows = {green, green, clearGreen, clearGreen}
                Return New Byte() {&HFF, 0, 0, 0, 0, &H49, &H92, &H24}.Concat(greenColor).ToArray()
            Case UPixelFormat.PF_BC4
                rows = Enumerable.Repeat(New Byte() {0, 0, 200, 255}, 4).ToArray()
                Return {200, 0, 0, 0, 0, 0, 0, 0}
            Case UPixelFormat.PF_BC5
                rows = Enumerable.Repeat(New Byte() {0, 50, 200, 255}, 4).ToArray()
                Return {200, 0, 0, 0, 0, 0, 0, 0, 50, 0, 0, 0, 0, 0, 0, 0}
            Case UPixelFormat.PF_A8R8G8B8
                rows = {red, blue, green, clearGreen}
                Return rows.SelectMany(Function(row) Enumerable.Repeat(row, 4).SelectMany(Function(pixel) pixel)).ToArray()
            Case UPixelFormat.PF_G8
                ' each grey byte widens to an opaque grey BGRA pixel
                rows = {New Byte() {10, 10, 10, 255}, New Byte() {20, 20, 20, 255}, New Byte() {30, 30, 30, 255}, New Byte() {40, 40, 40, 255}}
                Return {10, 10, 10, 10, 20, 20, 20, 20, 30, 30, 30, 30, 40, 40, 40, 40}
        End Select
        Throw New ArgumentException(format.ToString())
    End Function

    <Theory>
    <InlineData(UPixelFormat.PF_DXT1, UPixelFormat.PF_DXT1)>
    <InlineData(UPixelFormat.PF_DXT3, UPixelFormat.PF_DXT3)>
    <InlineData(UPixelFormat.PF_DXT5, UPixelFormat.PF_DXT5)>
    <InlineData(UPixelFormat.PF_BC4, UPixelFormat.PF_BC4)>
    <InlineData(UPixelFormat.PF_BC5, UPixelFormat.PF_BC5)>
    <InlineData(UPixelFormat.PF_A8R8G8B8, UPixelFormat.PF_A8R8G8B8)>
    <InlineData(UPixelFormat.PF_G8, UPixelFormat.PF_A8R8G8B8)>
    Public Sub ExportedDDSDecodesToKnownBGRA(format As UPixelFormat, ddsFormat As UPixelFormat)
        Dim rows As Byte()() = Nothing
        Dim raw = KnownBlock(format, rows)
        Dim pcProfile = Profile(Platforms.PC)

        Dim dds = DDSFile.FromFile(WriteFile("t.dds", DXT.CreateDDS(4, 4, format, pcProfile.TextureEncoding, raw)))

        Assert.Equal(ddsFormat, dds.PixelFormat)
        Assert.Equal({4UI, 4UI, 1UI}, {dds.SizeX, dds.SizeY, CUInt(dds.MipCount)})
        Dim size As New Coords(4, 4)
        ' the package's own data decodes as the DDS data does
        Dim expected = rows.SelectMany(Function(row) Enumerable.Repeat(row, 4).SelectMany(Function(pixel) pixel)).ToArray()
        Dim converter = PixelFormatInfo.Create(format).CreateConverter(pcProfile.TextureEncoding)
        Assert.Equal(expected, converter.ToBGRAImageData(size, size, 0, raw))
        Dim ddsConverter = PixelFormatInfo.Create(dds.PixelFormat).CreateConverter(pcProfile.TextureEncoding)
        Assert.Equal(expected, ddsConverter.ToBGRAImageData(size, size, 0, dds.Mips(0).RawImageData))
    End Sub

    <Fact>
    Public Sub DDSMipChainReadsBackWithBlockRoundedSmallMips()
        ' 8x8 DXT1: mips 8x8, 4x4, then 2x2 and 1x1 which still take one whole 4x4 block each
        Dim mips = {Enumerable.Range(0, 32).Select(Function(i) CByte(i)).ToArray(),
                    Enumerable.Repeat(CByte(1), 8).ToArray(), Enumerable.Repeat(CByte(2), 8).ToArray(), Enumerable.Repeat(CByte(3), 8).ToArray()}
        Dim chainFile = WriteFile("chain.dds", DXT.CreateDDS(8, 8, UPixelFormat.PF_DXT1, mips))
        ' dwMipMapCount (byte 28) counts the main image, as other tools write and read it
        Assert.Equal(4UI, BitConverter.ToUInt32(File.ReadAllBytes(chainFile.FullName), 28))
        ' dwCaps (byte 108) holds the texture bit that every DDS file must carry
        Assert.Equal(&H1000UI, BitConverter.ToUInt32(File.ReadAllBytes(chainFile.FullName), 108))

        Dim dds = DDSFile.FromFile(chainFile)
        Assert.Equal(4, dds.MipCount)
        Assert.Equal({8UI, 4UI, 4UI, 4UI}, dds.Mips.Select(Function(mip) mip.SizeX))
        Assert.Equal(mips, dds.Mips.Select(Function(mip) mip.RawImageData))

        ' the header-only read behind the import list counts the mips without reading them
        Dim stub = DDSFile.StubFromFile(chainFile)
        Assert.Equal({8UI, 8UI}, {stub.SizeX, stub.SizeY})
        Assert.Equal(4, stub.MipCount)
        Assert.Empty(stub.Mips)
    End Sub

    ''' <summary>
    ''' Console layouts: DDS data written for the platform (FromDDSImageData) is rearranged, and the
    ''' preview/export decoding (ToDDSImageData) restores it.
    ''' </summary>
    <Theory>
    <InlineData(Platforms.PS3, UPixelFormat.PF_A8R8G8B8, 16)>
    <InlineData(Platforms.XBox360, UPixelFormat.PF_DXT1, 128)>
    Public Sub ConsoleLayoutsRoundTrip(platform As Platforms, format As UPixelFormat, size As Integer)
        Dim info = PixelFormatInfo.Create(format)
        Dim converter = info.CreateConverter(Profile(platform).TextureEncoding)
        Dim data = Enumerable.Range(0, info.GetImageDataSize(New Coords(size, size))).Select(Function(i) CByte((i * 7 + i \ 256) And &HFF)).ToArray()

        Dim stored = converter.FromDDSImageData(New Coords(size, size), data)
        Assert.Equal(data.Length, stored.Length)
        Assert.NotEqual(data, stored)
        Assert.Equal(data, converter.ToDDSImageData(CUInt(size), CUInt(size), stored))
    End Sub

    ''' <summary>The PS4 layout, checked block by block: stored in Morton order, restored for the preview.</summary>
    <Fact>
    Public Sub PS4LayoutStoresBlocksInMortonOrder()
        ' 64x64 DXT1 is one 16x16-block row of 8x8 tiles: the third stored block is block (0,1)
        Dim info = PixelFormatInfo.Create(UPixelFormat.PF_DXT1)
        Dim converter = info.CreateConverter(Profile(Platforms.PS4).TextureEncoding)
        Dim data = Enumerable.Range(0, 16 * 16).SelectMany(Function(block) Enumerable.Repeat(CByte(block), 8)).ToArray()

        Dim stored = converter.FromDDSImageData(New Coords(64, 64), data)

        Assert.Equal({0, 1, 16, 17, 2, 3, 18, 19}, Enumerable.Range(0, 8).Select(Function(i) CInt(stored(i * 8))))
        Assert.Equal(data, converter.ToDDSImageData(64UI, 64UI, stored))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _folder.Delete(True)
    End Sub

End Class
