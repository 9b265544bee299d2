Imports UPK.Utils.Adapters
Imports UPK.Utils.Adapters.Objects.Textures
Imports UPK.Utils.Compressions
Imports UPK.Utils.GameProfiles
Imports UPK.Utils.TexturePacks
Imports UPK.Utils.TexturePacks.TFCs

''' <summary>
''' The texture pack stores behind ExportTFCCommand: the local and external TFC factories (one archive per key,
''' numbered from the package folder's custom TFC start index) and the legacy mapping file layout.
''' </summary>
Public Class TFCTests

    ''' <summary>
    ''' The profile of a default TestPackageBuilder; every mip, factory call and read-back in these
    ''' tests uses it, so data is written and read with one layout.
    ''' </summary>
    Private ReadOnly _profile As UPK.Utils.PackageProfiles.IPackageProfile = New TestPackageBuilder().Profile
    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test gets its own folder for the archives
    ''' and mapping files it writes.
    ''' </summary>
    Private ReadOnly _folder As New DirectoryInfo(TestPackages.NewFolder())

    ''' <summary>
    ''' Two DXT1 mips built from the seed; mip i gets width and height 16 &gt;&gt; i, so the first
    ''' is 16x16 and the second 8x8, all with the same compression flag and external flag.
    ''' </summary>
    Private Function Mips(compression As CompressionFlag, isExternal As Boolean, seed As Integer) As ITFCDDSFileMip()
        Return SeededMips(UPixelFormat.PF_DXT1, 16, 16, 2, seed).Select(Function(data, i) New TFCDDSFileMip(CUInt(16 >> i), CUInt(16 >> i), data, compression, isExternal, _profile)).ToArray()
    End Function

    <Fact>
    Public Sub ExternalMipsOfAKeyAreWrittenOnceLocalMipsCannotBeRegisteredTwice()
        ' a DLC folder: its archives are numbered from 5000
        Dim dlcFolder = PackageFolder.Create("", 5000)
        Dim external As New ExternalTFCFactory
        Dim first = external.RegisterMips("Env\Wall", Mips(CompressionFlag.LZO, True, 1), _folder, dlcFolder, _profile)
        Dim tfc = New FileInfo(Path.Combine(_folder.FullName, "Texture2D_5000.tfc"))
        Dim size = tfc.Length

        ' The second registration passes other data (seed 2), yet the name, index and offsets
        ' match the first, and the archive keeps its length, so the key alone decides and the new
        ' data is not appended.
        Dim again = external.RegisterMips("Env\Wall", Mips(CompressionFlag.LZO, True, 2), _folder, dlcFolder, _profile)
        Assert.Equal(("Texture2D", 5000), (again.Name, again.Index))
        Assert.Equal(first.Mips.Select(Function(mip) mip.Data.Offset), again.Mips.Select(Function(mip) mip.Data.Offset))
        ' FileInfo caches its Length from the first read; without Refresh the assertion would
        ' compare the cached value with itself.
        tfc.Refresh()
        Assert.Equal(size, tfc.Length)

        Dim local As New LocalTFCFactory
        Assert.Equal("LocalMips", local.RegisterMips("Env\Wall", Mips(CompressionFlag.None, False, 1), _folder, PackageFolder.Create("", 0), _profile).Name)
        Dim thrown = Assert.Throws(Of InvalidOperationException)(Function() local.RegisterMips("Env\Wall", Mips(CompressionFlag.None, False, 1), _folder, PackageFolder.Create("", 0), _profile))
        Assert.Equal("local mipmaps for Env\Wall are already registerd", thrown.Message)
    End Sub

    <Fact>
    Public Sub LegacyMappingFileReadsBackWithoutCompressionFields()
        Dim folder = PackageFolder.Create("", 0)
        Dim tfcMips = Mips(CompressionFlag.LZO, True, 3)
        Dim localMips = Mips(CompressionFlag.None, False, 4)
        ' One entry combining both stores for the same key: two LZO mips in the external archive
        ' and two uncompressed local mips, written in the legacy layout.
        Dim entry = FTextureEntry.Create(ObjectIdentifier.FromString("Env\Wall", False),
                                         New ExternalTFCFactory().RegisterMips("Env\Wall", tfcMips, _folder, folder, _profile),
                                         New LocalTFCFactory().RegisterMips("Env\Wall", localMips, _folder, folder, _profile), MappingFile.LegacyVersion)
        Dim path = System.IO.Path.Combine(_folder.FullName, "Old.TFCMapping")
        Call New MappingFile(path, {entry}, MappingFile.LegacyVersion).Write()

        ' header 0, then count; records of LZO mips have no compression field, None records one size
        Assert.Equal(0, BitConverter.ToInt32(File.ReadAllBytes(path), 0))
        Dim mapping As New MappingFile(path)
        mapping.Read()
        Assert.Equal(MappingFile.LegacyVersion, mapping.Version)
        Dim read = Assert.Single(mapping.TextureEntries)
        ' MipCount 4 is the two external plus the two local mips; the archive name carries index
        ' 0, the folder's start index.
        Assert.Equal(("Env\Wall", "Texture2D_0", 4), (read.TextureId.Id, read.TFCFullName, read.MipCount))
        ' The image data reads back as the raw seeded bytes, external mips (seed 3) before local
        ' ones (seed 4).
        Assert.Equal(SeededMips(UPixelFormat.PF_DXT1, 16, 16, 2, 3).Concat(SeededMips(UPixelFormat.PF_DXT1, 16, 16, 2, 4)),
                     read.GetMipmapDDSImageData(_folder, _profile, UPixelFormat.PF_DXT1))
    End Sub

End Class
