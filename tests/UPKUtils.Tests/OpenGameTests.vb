Imports UPK.Explorer.Repositories
Imports UPK.Explorer.Utils
Imports UPK.Utils.Adapters
Imports UPK.Utils.Adapters.Objects.Textures
Imports UPK.Utils.Compressions
Imports UPK.Utils.ExternalStorages
Imports UPK.Utils.GameProfiles
Imports UPK.Utils.Images.Converters
Imports UPK.Utils.Installations
Imports UPK.Utils.Packages

''' <summary>
''' Jobs "open a game folder" (OpenGameCommand -> OpenGameAsync -> OpenFolderAsync) and "generate the id
''' remappings file", through 002's GameProfiles, IdRemappingsManager and TextureRepositoryProvider.
''' </summary>
Public Class OpenGameTests
    Private Shared ReadOnly CookedFolder As String = "DishonoredGame\CookedPCConsole"

    Private Class LoadResult
        Public Packages As New List(Of IPackageAdapter)
        Public Errors As New Dictionary(Of String, String)
        Public TextureProvider As TextureRepositoryProvider
    End Class

    Public Sub New()
        ExplorerCalls.Start()
    End Sub

    ''' <summary>A Dishonored folder: two packages sharing a texture id, a file that is no package, an LZX package.</summary>
    Private Shared Function CreateGameFolder() As DirectoryInfo
        Dim gameFolder = Path.Combine(TestPackages.NewFolder(), "Dishonored")
        Dim cooked = Path.Combine(gameFolder, CookedFolder)
        For Each name In {"Town", "Docks"}
            Dim builder = TestPackages.Sample()
            builder.AddTexture("Sign", UPixelFormat.PF_DXT1, TestTextures.SeededMips(UPixelFormat.PF_DXT1, 16, 8, 1, name.Length))
            builder.Write(Path.Combine(cooked, name & ".upk"))
        Next
        System.IO.File.WriteAllText(Path.Combine(cooked, "Readme.upk"), "not a package")
        TestPackages.Sample().Write(Path.Combine(cooked, "Native.upk"), CompressionFlag.LZX)
        Return New DirectoryInfo(gameFolder)
    End Function

    ''' <summary>
    ''' The package loop of OpenFolderAsync (MainViewModel cannot load here), in its calls; the duplicate check
    ''' is OpenGameAsync's in Standard mode. Generating (outputIdRemappings set) loads every folder of the game.
    ''' </summary>
    Private Shared Function LoadFolders(component As IGameComponent, directory As DirectoryInfo, outputIdRemappings As FileInfo) As LoadResult
        Dim result As New LoadResult()
        Dim game = component.Game
        Dim resolver As New ExternalStorageResolver(directory, game)
        result.TextureProvider = New TextureRepositoryProvider(resolver, If(outputIdRemappings Is Nothing AndAlso Not game.IsUnknownGame, DuplicateIdCheckMode.None, DuplicateIdCheckMode.ImageDataCheckSum),
                                                               outputIdRemappings IsNot Nothing OrElse game.IsUnknownGame, directory)
        For Each pair In If(outputIdRemappings Is Nothing, component.PackageFolders, game.AllFolders)
            For Each folder In pair.GetAllDirectories(directory)
                For Each packageFile In GameManager.GetPackageFiles(folder, False).Where(Function(x) Not game.IsExcludedFile(x))
                    Dim adapter As IPackageAdapter = Nothing
                    Try
                        adapter = ExplorerCalls.LoadPackage(packageFile, pair, resolver, game)
                        If outputIdRemappings Is Nothing AndAlso Not game.IsUnknownGame AndAlso adapter.IdRemappings Is Nothing Then
                            Dim remappingFile = IdRemappingsManager.GetRemappingFileInfo(game.FileInfo, False)
                            result.Errors.Add(adapter.RelativePathFileName, $"Warning: Package not found in {remappingFile.Name}. Re-generating Id remapping file might be necessary.")
                        End If
                    Catch packageError As InvalidPackageSignatureException
                    Catch packageError As NotSupportedException
                        result.Errors.Add(PackageFolder.GetPackageRelativePathName(directory, packageFile), $"Package not supported: {packageError.Message}")
                    Catch packageError As Exception
                        result.Errors.Add(PackageFolder.GetPackageRelativePathName(directory, packageFile), $"Unexpected package error {packageError.GetType().Name}: {packageError.Message}")
                    End Try
                    If adapter IsNot Nothing Then
                        result.TextureProvider.TryRegisterPackageTextures(adapter, pair.GameComponent, result.Errors)
                        result.Packages.Add(adapter)
                        adapter.ClearCache()
                    End If
                Next
            Next
        Next
        Return result
    End Function

    <Fact>
    Public Sub OpenGameLoadsTheComponentFoldersAndListsPackageErrors()
        Dim folder = CreateGameFolder()
        ' A texture stored in another package: Quay.upk holds Rocks.Stones.T_Pebble, its mips at their offsets in Rocks.upk.
        Dim cooked = Path.Combine(folder.FullName, CookedFolder)
        Dim rocks As New TestPackageBuilder()
        Dim pebble = TestTextures.SeededMips(UPixelFormat.PF_DXT1, 16, 8, 2, 9)
        rocks.AddTexture("T_Pebble", UPixelFormat.PF_DXT1, pebble, group:=rocks.AddExport("Package", "Stones", {}))
        Dim rocksFile = rocks.Write(Path.Combine(cooked, "Rocks.upk"))
        Dim offsets = ExplorerCalls.OpenFile(rocksFile).Package.GetTextures().Single().GetMipmaps(MipLoadMode.All, AccessMode.ReadOnly).Select(Function(x) x.BulkDataOnDisk.Offset).ToArray()
        Dim quay As New TestPackageBuilder()
        quay.AddTexture("T_Pebble", UPixelFormat.PF_DXT1, pebble, tfc:=New TestTextures.TFCFile With {.Offsets = offsets}, group:=quay.AddExport("Package", "Stones", {}, quay.AddExport("Package", "Rocks", {})))
        quay.Write(Path.Combine(cooked, "Quay.upk"))

        Dim gameInfos = UPK.Explorer.Utils.GameProfiles.DetectGame(folder, False, True)
        Dim selectedGame = gameInfos.First()
        selectedGame.LoadIdRemappings(IdRemappingsManager.GetIdRemappingsFile(selectedGame.FileInfo))
        Dim gameInstance = Installations.GameInstance.Create(folder, selectedGame)
        ' No remapping file: the user accepts to generate it, which loads every folder of the game.
        Dim outputIdRemappings = IdRemappingsManager.GetRemappingFileInfo(selectedGame.FileInfo, False)
        Dim component = gameInstance.ValidComponents.First().Component
        Dim loaded = LoadFolders(component, gameInstance.GameDir, outputIdRemappings)
        loaded.TextureProvider.LoadTextures(True)

        ' The shipped profile first, then one generic profile per little-endian platform.
        Assert.Equal({"Dishonored", "Unknown game v801.30", "Unknown game v801.30", "Unknown game v801.30"}, gameInfos.Select(Function(x) x.DisplayName))
        Assert.False(outputIdRemappings.Exists)
        ' DLC folders are absent: such DLCs are neither valid nor invalid.
        Assert.Equal({"Dishonored"}, gameInstance.ValidComponents.Select(Function(x) x.DisplayName))
        Assert.Empty(gameInstance.InValidComponents)
        Assert.Equal(6, GameManager.GetPackageFileCount(component.PackageFolders.Single().GetAllDirectories(folder), selectedGame))
        Assert.Equal({"Docks.upk", "Quay.upk", "Rocks.upk", "Town.upk"}, loaded.Packages.Select(Function(x) x.FileInfo.Name).OrderBy(Function(x) x))
        Dim town = loaded.Packages.Single(Function(x) x.FileInfo.Name = "Town.upk")
        Assert.Equal(Path.Combine(CookedFolder, "Town.upk"), town.RelativePathFileName)
        Assert.Equal("Sign", town.GetTextures().Single().ExportObject.ObjectName.ToString())
        ' The proxy resolves to its source, which shows one user; Show/hide proxies lists it, not exportable, storage Rocks.upk.
        Dim repository = loaded.TextureProvider.TextureRepository
        Dim source = repository.Textures.Single(Function(x) x.Reference.Texture.ObjectName = "T_Pebble")
        Assert.Equal(("Rocks.upk", 1), (source.Reference.Package.FileInfo.Name, source.Proxies.Count()))
        Dim proxy = repository.AllTextures.Single(Function(x) x.Reference.Package.FileInfo.Name = "Quay.upk")
        Assert.Equal(("Rocks.upk", False), (proxy.GetStorageName(), proxy.Reference.Data.IsSupported))
        ' The file that is not a package is skipped; the LZX package is listed.
        Dim packageError = Assert.Single(loaded.Errors)
        Assert.Equal(Path.Combine(CookedFolder, "Native.upk"), packageError.Key)
        Assert.StartsWith("Unexpected package error InvalidOperationException: Error during LZX decompression", packageError.Value)
    End Sub

    <Fact>
    Public Sub GeneratedIdRemappingsAreReadBackAndUsed()
        ExplorerCalls.Start(ExplorerCalls.CopyDataFiles())
        Dim folder = CreateGameFolder()
        Dim game = UPK.Explorer.Utils.GameProfiles.DetectGame(folder, False, True).First()
        Dim component = Installations.GameInstance.Create(folder, game).ValidComponents.First().Component
        Dim outputIdRemappings = IdRemappingsManager.GetRemappingFileInfo(game.FileInfo, False)
        Dim loaded = LoadFolders(component, folder, outputIdRemappings)

        ' The end of OpenFolderAsync when generating: the textures load, IdRemappingsManager.CreateMapping is written.
        loaded.TextureProvider.LoadTextures(True)
        Dim mapping = IdRemappingsManager.CreateMapping(loaded.TextureProvider.TextureRepository, loaded.Packages)
        If Not outputIdRemappings.Directory.Exists Then outputIdRemappings.Directory.Create()
        mapping.ToXmlFile(outputIdRemappings.FullName)

        ' Re-open the game: IdRemappingsManager.GetIdRemappingsFile, then IGame.LoadIdRemappings.
        TestPackages.Sample().Write(Path.Combine(folder.FullName, CookedFolder, "Late.upk"))
        game.LoadIdRemappings(IdRemappingsManager.GetIdRemappingsFile(game.FileInfo))
        Dim reloaded = LoadFolders(component, folder, Nothing)

        ' Every package gets an entry; the texture id defined in both packages keeps its id in one and gets suffix 1 in the other.
        Assert.Equal(2, game.IdRemappings.Packages.Count())
        Assert.Equal({"Sign", "Sign\\1"}, reloaded.Packages.Where(Function(x) x.IdRemappings IsNot Nothing).Select(Function(x) x.GetTextureIds().Single().Id).OrderBy(Function(x) x))
        ' A package missing from the file still loads, with a warning.
        Assert.Contains(Path.Combine(CookedFolder, "Late.upk"), reloaded.Packages.Select(Function(x) x.RelativePathFileName))
        Assert.Equal("Warning: Package not found in Dishonored.IdRemappings.xml. Re-generating Id remapping file might be necessary.", reloaded.Errors(Path.Combine(CookedFolder, "Late.upk")))
    End Sub
End Class
