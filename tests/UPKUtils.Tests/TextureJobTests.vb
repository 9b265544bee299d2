Imports UPK.Explorer.TextureCollections
Imports UPK.Explorer.TexturePacks
Imports UPK.Explorer.Textures
Imports UPK.Explorer.Utils
Imports UPK.Utils.Adapters.Objects.Textures
Imports UPK.Utils.Adapters.Updaters
Imports UPK.Utils.GameProfiles.IdRemappings
Imports UPK.Utils.Images
Imports UPK.Utils.Images.Converters
Imports UPK.Utils.TexturePacks
Imports UPK.Utils.TexturePacks.TFCs

''' <summary>
''' The texture jobs of the explorer on packages made by the tests, opened as the package editor opens them:
''' export DDS (002's texture list rows and TextureExporter), inspect (002's MipmapsViewModel), and the texture
''' pack tab's Refresh, InjectTexturesCommand and ExportTFCCommand (in their calls: TexturePacks.MainViewModel's
''' handlers name WPF's MessageBox) on 002's Workspace.
''' </summary>
Public Class TextureJobTests

    ''' <summary>
    ''' xUnit makes a new instance of the class for each test, so ExplorerCalls.Start runs before
    ''' every test, ahead of the ExplorerCalls.OpenFile each test makes.
    ''' </summary>
    Public Sub New()
        ExplorerCalls.Start()
    End Sub

    ''' <summary>
    ''' The Extract textures tab's ExportTexturesCommand in its calls (its handler names WPF's MessageBox): the
    ''' rows of the list as TextureCollections.MainViewModel.Reload makes them (its Initialize also opens the first
    ''' row's Textures.MainViewModel, whose tabs take WPF brushes, on a worker thread that would re-read that
    ''' texture's mips during the export), each row its filters let through exported; the errors by id.
    ''' </summary>
    Private Shared Function ExportTextures(editor As PackageEditor, Optional ByRef storageFilter As FilterCollectionViewModel = Nothing) As Dictionary(Of String, String)
        ' Rows are ordered by id, so the exports and the error entries come in the same order on
        ' every run. Each row wraps a repository texture with the game component that the filters
        ' and the export read.
        Dim rows = editor.TextureProvider.TextureRepository.Textures.OrderBy(Function(x) x.Id).Select(Function(x) New TextureSummaryViewModel(x, editor.GameComponent)).ToArray()
        ' The storage filter is handed back through the ByRef parameter so a test can read which
        ' storage entries are ticked. It is also one of the three filters every row must pass.
        storageFilter = FilterCollectionViewModel.CreateStorageFilter(editor.GameComponent, rows)
        Dim filters = {FilterCollectionViewModel.CreateTypeFilter(editor.GameComponent, rows), FilterCollectionViewModel.CreatePixelFormatFilter(editor.GameComponent, rows), storageFilter}
        Dim errors As New Dictionary(Of String, String)
        ' A row is exported only when the type, pixel format and storage filters all let it
        ' through and CanExport is true. ToArray fixes that selection before the first export
        ' runs.
        For Each row In rows.Where(Function(x) filters.All(Function(filter) filter.IsFiltered(x)) AndAlso x.CanExport).ToArray()
            Try
                ' An exception from one row is kept under its id and the loop goes on, so one
                ' failing texture does not stop the others. The tests that check errors expect an
                ' empty dictionary.
                row.ExportDDS(editor.Resolver)
            Catch exportError As Exception
                errors.Add(row.Id, exportError.Message)
            End Try
        Next
        ' The import folders are created after the exports, as in the job's calls. Later,
        ' ImportFolder searches for the Imports root that this creates.
        Workspace.CreateImportTextureDirectoryInfos(editor.GameComponent)
        Return errors
    End Function

    ''' <summary>The files under the working folder's Exports, by their path from it, each read back.</summary>
    Private Shared Function Exported() As Dictionary(Of String, IDDSFile)
        ' Single throws unless exactly one Exports folder lies anywhere under the working folder,
        ' so a second one would break every export check.
        Dim exports = Directory.GetDirectories(UPK.Explorer.My.MySettings.Default.WorkingFolder, "Exports", SearchOption.AllDirectories).Single()
        ' Keys are paths relative to Exports with backslash separators on any platform, for
        ' example "PF_DXT1\Env.Diffuse.dds". Each file is parsed back with DDSFile.FromFile so the
        ' tests can compare header sizes and mip bytes.
        Return Directory.GetFiles(exports, "*", SearchOption.AllDirectories).ToDictionary(
            Function(x) Path.GetRelativePath(exports, x).Replace(Path.DirectorySeparatorChar, "\"c), Function(x) DDSFile.FromFile(New FileInfo(x)))
    End Function

    <Fact>
    Public Sub ExportTexturesWritesEachTextureAsDDSInItsFormatFolder()
        Dim builder As New TestPackageBuilder()
        Dim group = builder.AddExport("Package", "Env", {})
        ' The mip arrays are kept so that the top level of each exported file can be compared byte
        ' for byte with what the package holds. The last argument differs for each texture.
        Dim dxt1 = SeededMips(UPixelFormat.PF_DXT1, 16, 8, 3, 1)
        Dim dxt5 = SeededMips(UPixelFormat.PF_DXT5, 16, 8, 2, 2)
        Dim bc5 = SeededMips(UPixelFormat.PF_BC5, 16, 8, 1, 3)
        Dim argb = SeededMips(UPixelFormat.PF_A8R8G8B8, 16, 8, 2, 4)
        builder.AddTexture("Diffuse", UPixelFormat.PF_DXT1, dxt1, group:=group)
        builder.AddTexture("Mask", UPixelFormat.PF_DXT5, dxt5, group:=group)
        builder.AddTexture("Normal", UPixelFormat.PF_BC5, bc5, group:=group)
        builder.AddTexture("UI", UPixelFormat.PF_A8R8G8B8, argb, group:=group)
        Dim editor = ExplorerCalls.OpenFile(builder.Write(Path.Combine(TestPackages.NewFolder(), "Level.upk")))

        Dim errors = ExportTextures(editor)
        Dim exported = TextureJobTests.Exported()

        Assert.Empty(errors)
        ' The folder comes from the pixel format, but the A8R8G8B8 texture goes to "B8G8R8A8", not
        ' to a folder named after its enum. The file name is the group and the object name joined
        ' by a dot.
        Dim expected = {("PF_DXT1\Env.Diffuse.dds", dxt1(0)), ("PF_DXT5\Env.Mask.dds", dxt5(0)), ("PF_BC5\Env.Normal.dds", bc5(0)), ("B8G8R8A8\Env.UI.dds", argb(0))}
        Assert.Equal(expected.Select(Function(x) x.Item1).OrderBy(Function(x) x), exported.Keys.OrderBy(Function(x) x))
        ' Every file keeps the 16x8 size of its package texture, whatever its format.
        Assert.All(exported.Values, Sub(x) Assert.Equal({16UI, 8UI}, {x.SizeX, x.SizeY}))
        ' Only mip 0 is compared, and it must equal the first array given to AddTexture for the
        ' same texture.
        Assert.Equal(expected.Select(Function(x) x.Item2), expected.Select(Function(x) exported(x.Item1).Mips(0).RawImageData))
    End Sub

    <Fact>
    Public Sub ExportTakesTheFirstUsedMipFromThePackageOrItsTextureFileCache()
        Dim folder = TestPackages.NewFolder()
        Dim builder As New TestPackageBuilder()
        Dim dxt1 = SeededMips(UPixelFormat.PF_DXT1, 16, 8, 3, 1)
        Dim streamed = SeededMips(UPixelFormat.PF_DXT1, 32, 32, 4, 5)
        ' the two largest mips in Textures.tfc, the rest in the package
        builder.AddTexture("Streamed", UPixelFormat.PF_DXT1, streamed, 32, 32, NewTFC(folder, "Textures"), 2)
        ' top mip cooked out: the first used mip is the second one
        builder.AddTexture("Stripped", UPixelFormat.PF_DXT1, {Nothing, dxt1(1), dxt1(2)})
        ' its texture file cache is missing: nothing is written
        Dim lost = NewTFC(folder, "Lost")
        ' The cache file is deleted after the package is written and before it is opened, so the
        ' package names a texture file cache that cannot be found.
        builder.AddTexture("Lost", UPixelFormat.PF_DXT1, dxt1, tfc:=lost, externalCount:=1)
        Dim file = builder.Write(Path.Combine(folder, "Level.upk"))
        System.IO.File.Delete(lost.FilePath)
        Dim editor = ExplorerCalls.OpenFile(file)

        Dim storageFilter As FilterCollectionViewModel = Nothing
        ' The returned errors are not checked here; only the files that appear under Exports are.
        ExportTextures(editor, storageFilter)
        Dim exported = TextureJobTests.Exported()

        ' the storage the texture list shows and filters on; the missing one is not ticked
        Assert.Equal({"Local True", "Textures.tfc True", "Lost.tfc False"}, storageFilter.Items.OfType(Of FilterViewModel)().Select(Function(x) $"{x.Name} {x.IsChecked}"))
        ' Lost writes no file. Streamed and Stripped were added without a group, so their file
        ' names carry no group prefix.
        Assert.Equal({"PF_DXT1\Streamed.dds", "PF_DXT1\Stripped.dds"}, exported.Keys.OrderBy(Function(x) x))
        ' Streamed's file is 32 wide, its top level taken from the cache. Stripped's is 8 wide,
        ' because with the 16x8 level left empty its first used level is 8x4.
        Assert.Equal({32UI, 8UI}, {exported("PF_DXT1\Streamed.dds").SizeX, exported("PF_DXT1\Stripped.dds").SizeX})
        ' Each file's mip 0 holds the first stored level: streamed(0) read from Textures.tfc, and
        ' dxt1(1) read from the package.
        Assert.Equal({streamed(0), dxt1(1)}, {exported("PF_DXT1\Streamed.dds").Mips(0).RawImageData, exported("PF_DXT1\Stripped.dds").Mips(0).RawImageData})
    End Sub

    ''' <summary>
    ''' Writes DXT.CreateDDS's bytes for the given header size, format and mip arrays as
    ''' "&lt;id&gt;.dds" in dir. The format given may differ from the package texture's, which is
    ''' how the tests reach the format check.
    ''' </summary>
    Private Shared Function WriteDDS(dir As DirectoryInfo, id As String, format As UPixelFormat, mips As Byte()(), sizeX As UInteger, sizeY As UInteger) As FileInfo
        ' DirectoryInfo.Create does nothing when the folder already exists, so several files can
        ' go into one folder.
        dir.Create()
        Dim file As New FileInfo(Path.Combine(dir.FullName, id & ".dds"))
        System.IO.File.WriteAllBytes(file.FullName, DXT.CreateDDS(sizeX, sizeY, format, mips))
        Return file
    End Function

    ''' <summary>The Imports folder of a format where the user puts DDS files, as the texture export makes them.</summary>
    Private Shared Function ImportFolder(editor As PackageEditor, format As UPixelFormat) As DirectoryInfo
        ' Creating the import folders first means the Imports root exists before it is searched
        ' for; Single then throws if it is missing or appears twice.
        Workspace.CreateImportTextureDirectoryInfos(editor.GameComponent)
        Dim root = Directory.GetDirectories(UPK.Explorer.My.MySettings.Default.WorkingFolder, "Imports", SearchOption.AllDirectories).Single()
        ' The subfolder name comes from GetPixelFormatFolder, the same naming the export uses, so
        ' PF_DXT1 files go to a "PF_DXT1" folder.
        Return New DirectoryInfo(Path.Combine(root, UPixelFormatUtils.GetPixelFormatFolder(format)))
    End Function

    ''' <summary>RefreshAsync's calls for the package: the import files the repository holds, each checked against its texture, by id.</summary>
    Private Shared Function Refresh(editor As PackageEditor) As Dictionary(Of String, TextureImportInfo)
        Workspace.Clear()
        ' ddsFiles is keyed by texture id. The refresh test shows that a file naming no texture,
        ' or sitting in another format's folder, is not in it.
        Dim ddsFiles = Workspace.GetImportTextures(editor.GameComponent, editor.TextureProvider.TextureRepository)
        Dim infos As New Dictionary(Of String, TextureImportInfo)
        ' Only package textures that have an import file are checked, so textures with no file get
        ' no entry.
        For Each texture In editor.Package.GetTextures().Where(Function(x) ddsFiles.ContainsKey(x.Id))
            ' The texture is checked against a stub read from the file, not against fully loaded
            ' image data.
            Dim stub = DDSFile.StubFromFile(ddsFiles(texture.Id), True)
            Dim info As New TextureImportInfo With {.DDSFileInfo = ddsFiles(texture.Id), .DDSTextureInfo = stub, .PackageTextureInfo = texture.GetTextureInfo()}
            ' HasBulkDataTable takes the place that ImportErrorRules gives to mustMatchResolution;
            ' when it is true, a larger file of the same aspect ratio is rejected. A null message
            ' means the file can be injected.
            info.ImportErrorMessage = stub.GetImportErrorMessage(info.PackageTextureInfo, editor.Package.Profile.Summary.HasBulkDataTable)
            infos.Add(texture.Id, info)
        Next
        Return infos
    End Function

    <Fact>
    Public Sub InspectTextureDecodesEachMipForThePreview()
        Dim folder = TestPackages.NewFolder()
        Dim builder As New TestPackageBuilder()
        ' rows starts as Nothing and is filled by BlockMips; the expected pixels are built from
        ' it.
        Dim rows As Byte()() = Nothing
        ' externalCount:=1 puts one level in Textures.tfc and keeps the rest in the package, so
        ' the preview reads from both places.
        builder.AddTexture("Glass", UPixelFormat.PF_DXT5, BlockMips(UPixelFormat.PF_DXT5, 16, 8, 3, rows), tfc:=NewTFC(folder, "Textures"), externalCount:=1)
        Dim editor = ExplorerCalls.OpenFile(builder.Write(Path.Combine(folder, "Level.upk")))
        ' Single holds because Glass is the only texture in the package.
        Dim instance = editor.TextureProvider.TextureRepository.Textures.Single().Reference

        ' the Mipmaps tab as Textures.MainViewModel (its tabs take WPF brushes) makes it; it loads every mip's data
        Dim mipmaps As New MipmapsViewModel(instance, editor.Resolver, False)
        ' each mip's GetImage: TextureConverter.GetBitmap's calls without full data, short of its WPF bitmap, on the data kept on the mip
        Dim converter = PixelFormatInfo.Create(instance.Texture.PixelFormat).CreateConverter(instance.Texture.EncodingProfile)
        ' Zip pairs each view with the mip at the same position. The converter gets the view's
        ' size, the last mip size, the sub-mip index and the mip's raw data, and returns BGRA
        ' bytes.
        Dim previews = mipmaps.Mipmaps.Zip(instance.Texture.GetMipmaps(MipLoadMode.All, AccessMode.ReadOnly, False),
            Function(view, mip) converter.ToBGRAImageData(New Coords(view.SizeX, view.SizeY), New Coords(mip.LastMipSizeX, mip.LastMipSizeY), mip.SubMipIndex, mip.GetImageData(editor.Resolver, True).Data))

        ' For each level, pixel row y repeats rows(y Mod 4) across the width, so the 4-row pattern
        ' of one block repeats down the image. For 4x2 this gives rows(0) four times, then rows(1)
        ' four times.
        Dim expected = {(16, 8), (8, 4), (4, 2)}.Select(Function(size) Enumerable.Range(0, size.Item2).SelectMany(Function(y) Enumerable.Repeat(rows(y Mod 4), size.Item1).SelectMany(Function(pixel) pixel)).ToArray())
        Assert.Equal(expected, previews)
    End Sub

    <Fact>
    Public Sub RefreshMatchesImportFilesWithTheirImportErrors()
        Dim folder = TestPackages.NewFolder()
        Dim builder As New TestPackageBuilder()
        Dim group = builder.AddExport("Package", "Env", {})
        ' Three DXT1 textures and one DXT5 texture, all 16x8 with 3 mips, grouped under Env.
        For Each name In {"Wall", "Floor", "Sign"}
            builder.AddTexture(name, UPixelFormat.PF_DXT1, SeededMips(UPixelFormat.PF_DXT1, 16, 8, 3, 1), group:=group)
        Next
        builder.AddTexture("Sky", UPixelFormat.PF_DXT5, SeededMips(UPixelFormat.PF_DXT5, 16, 8, 3, 2), group:=group)
        Dim editor = ExplorerCalls.OpenFile(builder.Write(Path.Combine(folder, "Level.upk")))
        Dim dxt1 = ImportFolder(editor, UPixelFormat.PF_DXT1)
        Dim dxt5 = ImportFolder(editor, UPixelFormat.PF_DXT5)
        ' Wall's file is 32x16 with 4 mips: twice the size, the same aspect ratio and one more
        ' level. The assertions show it is accepted.
        WriteDDS(dxt1, "Env.Wall", UPixelFormat.PF_DXT1, SeededMips(UPixelFormat.PF_DXT1, 32, 16, 4, 3), 32, 16)
        ' Floor's file is square while the texture is 16x8, so its aspect ratio differs.
        WriteDDS(dxt1, "Env.Floor", UPixelFormat.PF_DXT1, SeededMips(UPixelFormat.PF_DXT1, 16, 16, 3, 3), 16, 16)
        ' one level, its dwMipMapCount 1
        WriteDDS(dxt1, "Env.Sign", UPixelFormat.PF_DXT1, SeededMips(UPixelFormat.PF_DXT1, 16, 8, 1, 3), 16, 8)
        ' Sky's file sits in the DXT5 folder but its header says DXT1, so it is found by its
        ' folder and rejected by its format.
        WriteDDS(dxt5, "Env.Sky", UPixelFormat.PF_DXT1, SeededMips(UPixelFormat.PF_DXT1, 16, 8, 3, 3), 16, 8)
        ' no such texture, and a texture of another format: not listed
        WriteDDS(dxt1, "Env.Door", UPixelFormat.PF_DXT1, SeededMips(UPixelFormat.PF_DXT1, 16, 8, 3, 3), 16, 8)
        WriteDDS(dxt5, "Env.Wall", UPixelFormat.PF_DXT5, SeededMips(UPixelFormat.PF_DXT5, 16, 8, 3, 3), 16, 8)

        Dim infos = Refresh(editor)

        ' The folder check shows that the DXT1 file was chosen for Wall, not the one in the DXT5
        ' folder.
        Assert.Equal(dxt1.FullName, infos("Env\Wall").DDSFileInfo.DirectoryName)
        ' Ids join the group and the name with a backslash, while the file names join them with a
        ' dot.
        Assert.Equal({"Env\Floor", "Env\Sign", "Env\Sky", "Env\Wall"}, infos.Keys.OrderBy(Function(x) x))
        Assert.Null(infos("Env\Wall").ImportErrorMessage)
        Assert.Equal("Cannot import DDS with resolution 16x16. Different aspect ratio from package texture: 16x8", infos("Env\Floor").ImportErrorMessage)
        Assert.Equal("Cannot import DDS with 1 mipmap. Package texture has 3 mipmap(s)", infos("Env\Sign").ImportErrorMessage)
        Assert.Equal("Cannot import DDS with pixel format PF_DXT1. Package texture format is PF_DXT5", infos("Env\Sky").ImportErrorMessage)
    End Sub

    ''' <summary>The import checks not met above, against the package's texture info.</summary>
    <Theory>
    <InlineData("Gray", UPixelFormat.PF_A8R8G8B8, 16, 8, 2, False, Nothing)>
    <InlineData("Wall", UPixelFormat.PF_A8R8G8B8, 16, 8, 3, False, "Cannot import DDS with pixel format PF_A8R8G8B8. Package texture format is PF_DXT1")>
    <InlineData("Icon", UPixelFormat.PF_DXT1, 32, 16, 1, False, Nothing)>
    <InlineData("Wall", UPixelFormat.PF_DXT1, 8, 4, 1, False, Nothing)>
    <InlineData("Wall", UPixelFormat.PF_DXT1, 32, 16, 4, True, "Cannot import DDS with resolution 32x16. Different resolution from package texture: 16x8")>
    <InlineData("Wall", UPixelFormat.PF_DXT1, 48, 24, 3, False, "Cannot import DDS with resolution 48x24. Resolution must be a power of 2 (1, 2, 4, 8...) ratio of the package texture: 16x8")>
    Public Sub ImportErrorRules(textureName As String, ddsFormat As UPixelFormat, sizeX As Integer, sizeY As Integer, mipCount As Integer, mustMatchResolution As Boolean, expected As String)
        ' Case by case: the G8 texture takes an A8R8G8B8 file, but the DXT1 Wall does not. The
        ' one-mip Icon takes a one-mip 32x16 file, and an 8x4 file at half size passes. With
        ' mustMatchResolution true, 32x16 is rejected. At 48x24, three times the size, the ratio
        ' is not a power of two.
        Dim folder = TestPackages.NewFolder()
        Dim builder As New TestPackageBuilder()
        builder.AddTexture("Wall", UPixelFormat.PF_DXT1, SeededMips(UPixelFormat.PF_DXT1, 16, 8, 3, 1))
        builder.AddTexture("Icon", UPixelFormat.PF_DXT1, SeededMips(UPixelFormat.PF_DXT1, 16, 8, 1, 1))
        builder.AddTexture("Gray", UPixelFormat.PF_G8, SeededMips(UPixelFormat.PF_G8, 16, 8, 2, 1))
        ' The case's name picks one of the three textures; the other two serve other cases.
        Dim texture = ExplorerCalls.OpenFile(builder.Write(Path.Combine(folder, "Level.upk"))).Package.GetTextures().Single(Function(x) x.ObjectName = textureName)
        ' The file is written straight into the test folder, not into an Imports folder, since
        ' only the stub check runs here.
        Dim dds = WriteDDS(New DirectoryInfo(folder), textureName, ddsFormat, SeededMips(ddsFormat, sizeX, sizeY, mipCount, 2), CUInt(sizeX), CUInt(sizeY))

        ' A Nothing in the case data means the file is accepted with no message.
        Assert.Equal(expected, DDSFile.StubFromFile(dds).GetImportErrorMessage(texture.GetTextureInfo(), mustMatchResolution))
    End Sub

    <Fact>
    Public Sub InjectTexturesWritesACopyWhoseTexturesHoldTheDDSImages()
        Dim folder = TestPackages.NewFolder()
        Dim builder As New TestPackageBuilder()
        Dim group = builder.AddExport("Package", "Env", {})
        builder.AddTexture("Wall", UPixelFormat.PF_DXT1, SeededMips(UPixelFormat.PF_DXT1, 16, 8, 3, 1), group:=group)
        ' Streamed is DXT5, 32x32 with 4 mips, the two largest in Textures.tfc, under group Env.
        builder.AddTexture("Streamed", UPixelFormat.PF_DXT5, SeededMips(UPixelFormat.PF_DXT5, 32, 32, 4, 2), 32, 32, NewTFC(folder, "Textures"), 2, group)
        builder.AddTexture("Sky", UPixelFormat.PF_DXT1, SeededMips(UPixelFormat.PF_DXT1, 16, 8, 3, 1), group:=group)
        ' Door gets no DDS file, and its mips are kept to show it passes through the update
        ' unchanged.
        Dim untouched = SeededMips(UPixelFormat.PF_DXT1, 16, 8, 3, 4)
        builder.AddTexture("Door", UPixelFormat.PF_DXT1, untouched, group:=group)
        Dim file = builder.Write(Path.Combine(folder, "Level.upk"))
        Dim editor = ExplorerCalls.OpenFile(file)
        Dim importFolder = TextureJobTests.ImportFolder(editor, UPixelFormat.PF_DXT1)
        ' a whole non-square chain down to 1x1, and a partial chain of two levels
        Dim wall = SeededMips(UPixelFormat.PF_DXT1, 32, 16, 6, 7)
        Dim streamed = SeededMips(UPixelFormat.PF_DXT5, 32, 32, 2, 8)
        WriteDDS(importFolder, "Env.Wall", UPixelFormat.PF_DXT1, wall, 32, 16)
        WriteDDS(TextureJobTests.ImportFolder(editor, UPixelFormat.PF_DXT5), "Env.Streamed", UPixelFormat.PF_DXT5, streamed, 32, 32)
        ' Sky's 8x8 file has a different aspect ratio from its 16x8 texture, so it is the one
        ' injection expected to fail.
        WriteDDS(importFolder, "Env.Sky", UPixelFormat.PF_DXT1, SeededMips(UPixelFormat.PF_DXT1, 8, 8, 2, 7), 8, 8)
        Dim infos = Refresh(editor)

        ' InjectAsync: the errors its report lists, the copy its notification names
        Dim injectionErrors As New Dictionary(Of String, String)
        Dim updates As New List(Of TextureUpdate)
        ' Passing the ids from Refresh limits the loop to textures that have an import file, so
        ' Door is left out.
        For Each texture In editor.Package.GetTextures(infos.Keys.ToArray())
            Try
                ' GetDDSTextureData throws for a file that fails the checks. Sky's message is the
                ' same aspect-ratio text that the import check gives.
                updates.Add(New TextureUpdate(texture, texture.GetDDSTextureData(infos(texture.Id).DDSFileInfo), Nothing))
            Catch injectionError As Exception
                injectionErrors.Add(texture.Id, injectionError.Message)
            End Try
        Next
        ' The copy is written next to the package as Level_copy.upk, and every check below reads
        ' that copy.
        Dim copy As New FileInfo(Path.Combine(file.DirectoryName, $"{Path.GetFileNameWithoutExtension(file.Name)}_copy{file.Extension}"))
        editor.Package.Updater.UpdateTextures(updates)
        editor.Package.Updater.Write(copy, Nothing)

        ' Single also asserts that Sky was the only texture to fail.
        Assert.Equal("Cannot import DDS with resolution 8x8. Different aspect ratio from package texture: 16x8", Assert.Single(injectionErrors).Value)
        Dim copyEditor = ExplorerCalls.OpenFile(copy)
        Dim injected = copyEditor.Package.GetTextures().ToDictionary(Function(x) x.ObjectName)
        ' every level of the DDS down to one pixel; levels under one block take a whole block
        Dim wallMips = injected("Wall").GetMipmaps(MipLoadMode.All, AccessMode.ReadOnly, True)
        ' The six DDS levels are 32x16, 16x8, 8x4, 4x2, 2x1 and 1x1; DXT1 works in 4x4 blocks, so
        ' the last three report as 4x4.
        Assert.Equal({"32x16", "16x8", "8x4", "4x4", "4x4", "4x4"}, wallMips.Select(Function(mip) $"{mip.SizeX}x{mip.SizeY}"))
        ' Each stored level holds exactly the bytes of the matching DDS level.
        Assert.Equal(wall, wallMips.Select(Function(mip) mip.GetImageData(copyEditor.Resolver, True).Data))
        ' injected into the package itself, no longer from the texture file cache
        Dim streamedMips = injected("Streamed").GetMipmaps(MipLoadMode.All, AccessMode.ReadOnly, True)
        Assert.All(streamedMips, Sub(mip) Assert.False(mip.IsExternalFile))
        ' after the chain, 8x8 takes the blocks (2 row, 2 col) of 16x16: 0, 2, 8 and 10
        Dim halved = {0, 2, 8, 10}.SelectMany(Function(block) streamed(1).Skip(block * 16).Take(16)).ToArray()
        ' The first two levels are the DDS's own; the third, 8x8, is derived from the 16x16 level.
        ' A DXT5 block is 16 bytes, and 16x16 has 4x4 blocks.
        Assert.Equal(streamed.Append(halved), streamedMips.Take(3).Select(Function(mip) mip.GetImageData(copyEditor.Resolver, True).Data))
        ' Door, which had no file, keeps every level it had.
        Assert.Equal(untouched, injected("Door").GetMipmaps(MipLoadMode.All, AccessMode.ReadOnly, True).Select(Function(mip) mip.GetImageData(copyEditor.Resolver, True).Data))
        ' Sky keeps its 16x8 size because its update failed and was never added.
        Assert.Equal(16, injected("Sky").SizeX)
        ' the copy's texture exports the injected image
        ExportTextures(copyEditor)
        ' The exported top level equals wall(0), so the copy holds the injected 32x16 image.
        Assert.Equal(wall(0), Exported()("PF_DXT1\Env.Wall.dds").Mips(0).RawImageData)
    End Sub

    <Fact>
    Public Sub ExportTFCBuildsTexturePackAndMappingFile()
        Dim folder = TestPackages.NewFolder()
        Dim builder As New TestPackageBuilder()
        Dim group = builder.AddExport("Package", "Env", {})
        ' Streamed is DXT1, 32x32 with 4 mips, its two largest in Textures.tfc, so its smallest
        ' cache level is 16x16.
        builder.AddTexture("Streamed", UPixelFormat.PF_DXT1, SeededMips(UPixelFormat.PF_DXT1, 32, 32, 4, 1), 32, 32, NewTFC(folder, "Textures"), 2, group)
        builder.AddTexture("Wall", UPixelFormat.PF_DXT5, SeededMips(UPixelFormat.PF_DXT5, 16, 8, 3, 1), group:=group)
        Dim editor = ExplorerCalls.OpenFile(builder.Write(Path.Combine(folder, "Level.upk")))
        Dim package = editor.Package
        Dim component = editor.GameComponent
        ' the Create texture pack button shows for a game, opened with its id remappings (OpenGameAsync)
        component.Game.LoadIdRemappings(New GameRemapping())
        Dim streamed = SeededMips(UPixelFormat.PF_DXT1, 32, 32, 4, 5)
        ' Wall's file has 5 levels, 16x8 down to 1x1, against the texture's 3.
        Dim wall = SeededMips(UPixelFormat.PF_DXT5, 16, 8, 5, 6)
        WriteDDS(ImportFolder(editor, UPixelFormat.PF_DXT1), "Env.Streamed", UPixelFormat.PF_DXT1, streamed, 32, 32)
        WriteDDS(ImportFolder(editor, UPixelFormat.PF_DXT5), "Env.Wall", UPixelFormat.PF_DXT5, wall, 16, 8)
        Dim infos = Refresh(editor)
        Dim packFolder As New DirectoryInfo(Workspace.GetExportTexturePackFolderPath(component))
        packFolder.Create()
        ' A leftover tfc file is placed in the pack folder before the export; the final file
        ' listing shows it is gone.
        System.IO.File.WriteAllBytes(Path.Combine(packFolder.FullName, "Texture2D_7.tfc"), {1, 2, 3})

        ' ExportAsync: the game patch stub, old mapping and tfc files go, one pair of factories serves every texture
        GamePatchFactory.CreateGamePatchStub(packFolder, component)
        ' Files are removed by extension, so Texture2D_7.tfc and any old mapping file go while the
        ' other files in the folder stay.
        For Each oldFile In packFolder.GetFiles().Where(Function(x) x.Extension = UPK.Utils.UConstants.TFCMappingExtension OrElse x.Extension = UPK.Utils.UConstants.TFCExtension)
            oldFile.Delete()
        Next
        ' One factory pair is made once and passed to every entry; the listing shows a single
        ' Texture2D_0.tfc and a single LocalMips_0.tfc.
        Dim localFactory As New LocalTFCFactory
        Dim externalFactory As New ExternalTFCFactory
        Dim entries = package.GetTextures().Where(Function(x) infos.ContainsKey(x.Id)).Select(
            Function(x) x.GetExportTextureEntry(infos(x.Id).DDSFileInfo, packFolder, package.PackageFolder, MappingFile.CurrentVersion, component.Game.EnableCustomTFCs, localFactory, externalFactory)).ToArray()
        ' The name comes from the component's TFCMappingFileName plus the mapping extension; for
        ' this component it is "Dishonored.TFCMapping".
        Dim mappingPath = Path.Combine(packFolder.FullName, $"{component.TFCMappingFileName}{UPK.Utils.UConstants.TFCMappingExtension}")
        ' Call lets Write run on a new MappingFile without storing it in a variable.
        Call New MappingFile(mappingPath, entries, MappingFile.CurrentVersion).Write()

        ' Ordinal ordering keeps the expected list independent of the current culture.
        Assert.Equal({"Dishonored.TFCMapping", "GameProfile.IdRemappings.xml", "GameProfile.xml", "LocalMips_0.tfc", "ObjectDescriptors.xml", "PackageExtensions.xml", "Texture2D_0.tfc"},
                     packFolder.GetFiles().Select(Function(x) x.Name).OrderBy(Function(x) x, StringComparer.Ordinal))
        Dim mapping As New MappingFile(mappingPath)
        ' A fresh MappingFile reads the written file back, so the checks cover what is on disk,
        ' not the entries held in memory.
        mapping.Read()
        Assert.Equal(MappingFile.CurrentVersion, mapping.Version)
        Dim read = mapping.TextureEntries.ToDictionary(Function(x) x.TextureId.Id)
        ' the levels as large as the package's smallest tfc mip go to the pack's tfc, the others to the local mips
        Assert.Equal(("Texture2D_0", 6, 32UI, 32UI), (read("Env\Streamed").TFCFullName, read("Env\Streamed").MipCount, read("Env\Streamed").SizeX, read("Env\Streamed").SizeY))
        ' With 16x16 as the smallest cache level, the 32x32 and 16x16 levels go to the pack's tfc
        ' with LZO; the four smaller ones stay local and uncompressed.
        Assert.Equal({"ExternalFile LZO", "ExternalFile LZO", "Local None", "Local None", "Local None", "Local None"},
                     read("Env\Streamed").GetMips(packFolder, 0, package.Profile).Select(Function(mip) $"{mip.StorageType} {mip.CompressionFlag}"))
        ' Wall has no tfc and takes the DDS's 5 levels, not the texture's 3.
        Assert.Equal((False, 5, 16UI, 8UI), (read("Env\Wall").HasTFC, read("Env\Wall").MipCount, read("Env\Wall").SizeX, read("Env\Wall").SizeY))
        ' The two added levels repeat streamed(3), the 4x4 block, since in DXT1 2x2 and 1x1 each
        ' fill one whole block.
        Assert.Equal(streamed.Concat({streamed(3), streamed(3)}), read("Env\Streamed").GetMipmapDDSImageData(packFolder, package.Profile, UPixelFormat.PF_DXT1))
        ' Wall's levels come back exactly as written in its DDS.
        Assert.Equal(wall, read("Env\Wall").GetMipmapDDSImageData(packFolder, package.Profile, UPixelFormat.PF_DXT5))
    End Sub

End Class
