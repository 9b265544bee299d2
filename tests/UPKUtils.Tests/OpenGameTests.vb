Imports UPK.Explorer.Repositories
Imports UPK.Explorer.Services
Imports UPK.Explorer.Utils
Imports UPK.Utils.Adapters
Imports UPK.Utils.Adapters.Objects.Textures
Imports UPK.Utils.Compressions
Imports UPK.Utils.ExternalStorages
Imports UPK.Utils.GameProfiles
Imports UPK.Utils.GameProfiles.IdRemappings
Imports UPK.Utils.Images.Converters
Imports UPK.Utils.Installations
Imports UPK.Utils.Packages

''' <summary>
''' Jobs "open a game folder" (OpenGameCommand -> OpenGameAsync -> OpenFolderAsync) and "generate the id
''' remappings file", through the 003 calls of MainViewModel and IdRemappingsManager.
''' </summary>
Public Class OpenGameTests
    Private Shared ReadOnly CookedFolder As String = "DishonoredGame\CookedPCConsole"

    Private Class LoadResult
        Public Packages As New List(Of IPackageAdapter)
        Public Errors As New Dictionary(Of String, String)
        Public Textures As TextureRepositoryProvider
    End Class

    ''' <summary>The progress view's busyness service, which the texture repository reports to.</summary>
    Private Class IdleBusyness
        Implements IBusynessService
        Public ReadOnly Property IsBusy As Boolean Implements IBusynessService.IsBusy
        Public ReadOnly Property IsCancelling As Boolean Implements IBusynessService.IsCancelling
        Public Sub SetBusyness(message As String) Implements IBusynessService.SetBusyness
        End Sub
        Public Sub SetBusyness(message As String, count As Integer) Implements IBusynessService.SetBusyness
        End Sub
        Public Sub SetProgress(value As Integer, Optional name As String = Nothing) Implements IBusynessService.SetProgress
        End Sub
        Public Sub SetIdleness() Implements IBusynessService.SetIdleness
        End Sub
    End Class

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

    ''' <summary>The package loop of OpenFolderAsync, with its texture registration.</summary>
    Private Shared Function LoadFolders(calls As ExplorerCalls, game As IGame, folders As IEnumerable(Of IPackageFolder), directory As DirectoryInfo, generating As Boolean) As LoadResult
        Dim result As New LoadResult()
        Dim resolver As New ExternalStorageResolver(directory, game)
        result.Textures = New TextureRepositoryProvider(resolver, DuplicateIdCheckMode.None, generating OrElse game.IsUnknownGame, directory)
        For Each pair In folders
            For Each folder In pair.GetAllDirectories(directory)
                For Each packageFile In GameManager.GetPackageFiles(folder, False).Where(Function(x) Not game.IsExcludedFile(x)).OrderBy(Function(x) x.Name)
                    Dim adapter As IPackageAdapter = Nothing
                    Try
                        adapter = calls.LoadPackage(packageFile, pair, resolver, game)
                        If Not generating AndAlso Not game.IsUnknownGame AndAlso adapter.IdRemappings Is Nothing Then
                            Dim remappingFile = ExplorerCalls.GetRemappingFileInfo(game.FileInfo)
                            result.Errors.Add(adapter.RelativePathFileName, $"Warning: Package not found in {remappingFile.Name}. Re-generating Id remapping file might be necessary.")
                        End If
                    Catch packageError As InvalidPackageSignatureException
                    Catch packageError As Exception
                        result.Errors.Add(PackageFolder.GetPackageRelativePathName(directory, packageFile), $"Unexpected package error {packageError.GetType().Name}: {packageError.Message}")
                    End Try
                    If adapter IsNot Nothing Then
                        result.Textures.TryRegisterPackageTextures(adapter, pair.GameComponent, result.Errors)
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
        Dim calls = ExplorerCalls.Started()
        Dim folder = CreateGameFolder()
        ' A texture stored in another package: Quay.upk holds Rocks.Stones.T_Pebble, its mips at their offsets in Rocks.upk.
        Dim cooked = Path.Combine(folder.FullName, CookedFolder)
        Dim rocks As New TestPackageBuilder()
        Dim pebble = TestTextures.SeededMips(UPixelFormat.PF_DXT1, 16, 8, 2, 9)
        rocks.AddTexture("T_Pebble", UPixelFormat.PF_DXT1, pebble, group:=rocks.AddExport("Package", "Stones", {}))
        Dim rocksFile = rocks.Write(Path.Combine(cooked, "Rocks.upk"))
        Dim offsets = OpenPackageTests.OpenFile(calls, rocksFile).GetTextures().Single().GetMipmaps(MipLoadMode.All, AccessMode.ReadOnly).Select(Function(x) x.BulkDataOnDisk.Offset).ToArray()
        Dim quay As New TestPackageBuilder()
        quay.AddTexture("T_Pebble", UPixelFormat.PF_DXT1, pebble, tfc:=New TestTextures.TFCFile With {.Offsets = offsets}, group:=quay.AddExport("Package", "Stones", {}, quay.AddExport("Package", "Rocks", {})))
        quay.Write(Path.Combine(cooked, "Quay.upk"))

        Dim gameInfos = calls.DetectGame(folder, False, True)
        Dim selectedGame = gameInfos.First()
        selectedGame.LoadIdRemappings(Nothing)
        Dim gameInstance = Installations.GameInstance.Create(folder, selectedGame)
        Dim component = gameInstance.ValidComponents.First().Component
        ' No remapping file: the user accepts to generate it, which loads every folder of the game.
        Dim loaded = LoadFolders(calls, component.Game, component.Game.AllFolders, gameInstance.GameDir, True)
        ServiceLocator.Instance.RegisterService(Of IBusynessService)(New IdleBusyness())
        loaded.Textures.LoadTextures(True)

        ' The shipped profile first, then one generic profile per little-endian platform.
        Assert.Equal({"Dishonored", "Unknown game v801.30", "Unknown game v801.30", "Unknown game v801.30"}, gameInfos.Select(Function(x) x.DisplayName))
        Assert.False(ExplorerCalls.GetRemappingFileInfo(selectedGame.FileInfo).Exists)
        ' DLC folders are absent: such DLCs are neither valid nor invalid.
        Assert.Equal({"Dishonored"}, gameInstance.ValidComponents.Select(Function(x) x.DisplayName))
        Assert.Empty(gameInstance.InValidComponents)
        Assert.Equal(6, GameManager.GetPackageFileCount(component.PackageFolders.Single().GetAllDirectories(folder), selectedGame))
        Assert.Equal({"Docks.upk", "Quay.upk", "Rocks.upk", "Town.upk"}, loaded.Packages.Select(Function(x) x.FileInfo.Name))
        Assert.Equal(Path.Combine(CookedFolder, "Town.upk"), loaded.Packages(3).RelativePathFileName)
        Assert.Equal("Sign", loaded.Packages(3).GetTextures().Single().ExportObject.ObjectName.ToString())
        ' The proxy resolves to its source, which shows one user; Show/hide proxies lists it, not exportable, storage Rocks.upk.
        Dim repository = loaded.Textures.TextureRepository
        Dim source = repository.Textures.Single(Function(x) x.Reference.Texture.ObjectName = "T_Pebble")
        Assert.Equal(("Rocks.upk", 1), (source.Reference.Package.FileInfo.Name, source.Proxies.Count()))
        ' what the row's TFC and CanExport read (TextureSummaryViewModel itself reads My.Settings, which does not load here)
        Dim proxy = repository.AllTextures.Single(Function(x) x.Reference.Package.FileInfo.Name = "Quay.upk")
        Assert.Equal(("Rocks.upk", False), (proxy.GetStorageName(), proxy.Reference.Data.IsSupported))
        ' The file that is not a package is skipped; the LZX package is listed.
        Dim packageError = Assert.Single(loaded.Errors)
        Assert.Equal(Path.Combine(CookedFolder, "Native.upk"), packageError.Key)
        Assert.StartsWith("Unexpected package error InvalidOperationException: Error during LZX decompression", packageError.Value)
    End Sub

    <Fact>
    Public Sub GeneratedIdRemappingsAreReadBackAndUsed()
        Dim root = ExplorerCalls.CopyDataFiles()
        Dim calls As New ExplorerCalls()
        calls.Initialize(root)
        Dim folder = CreateGameFolder()
        Dim game = calls.DetectGame(folder, False, True).First()
        Dim outputIdRemappings = ExplorerCalls.GetRemappingFileInfo(game.FileInfo)
        Dim loaded = LoadFolders(calls, game, game.AllFolders, folder, True)

        ' IdRemappingsManager.CreateMapping: every package gets an entry; a texture id defined in several
        ' packages keeps its id in the first and gets suffixes 1, 2... in the others.
        Dim stubs = loaded.Packages.ToDictionary(Function(x) x.RelativePathFileNameLowerCase, Function(x) New List(Of ObjectRemapping))
        For Each duplicate In loaded.Packages.SelectMany(Function(package) package.GetTextureIds().Select(Function(id) (Package:=package, Id:=id.Id))).GroupBy(Function(x) x.Id).Where(Function(x) x.Count() > 1)
            For suffix = 1 To duplicate.Count() - 1
                stubs(duplicate.ElementAt(suffix).Package.RelativePathFileNameLowerCase).Add(ObjectRemapping.Create(duplicate.Key, suffix))
            Next
        Next
        Dim mapping = GameRemapping.Create(stubs.Select(Function(x) PackageRemapping.Create(x.Key, If(x.Value.Any, x.Value.ToArray(), Nothing))).OrderBy(Function(x) x.Path).ToArray())
        If Not outputIdRemappings.Directory.Exists Then outputIdRemappings.Directory.Create()
        mapping.ToXmlFile(outputIdRemappings.FullName)

        ' Re-open the game: IdRemappingsManager.GetIdRemappingsFile, then IGame.LoadIdRemappings.
        TestPackages.Sample().Write(Path.Combine(folder.FullName, CookedFolder, "Late.upk"))
        game.LoadIdRemappings(GameRemapping.FromXmlFile(ExplorerCalls.GetRemappingFileInfo(game.FileInfo).FullName))
        Dim reloaded = LoadFolders(calls, game, game.AllFolders, folder, False)

        Assert.Equal(2, game.IdRemappings.Packages.Count())
        Assert.Equal({"Sign", "Sign\\1"}, reloaded.Packages.Where(Function(x) x.IdRemappings IsNot Nothing).Select(Function(x) x.GetTextureIds().Single().Id).OrderBy(Function(x) x))
        ' A package missing from the file still loads, with a warning.
        Assert.Contains(Path.Combine(CookedFolder, "Late.upk"), reloaded.Packages.Select(Function(x) x.RelativePathFileName))
        Assert.Equal("Warning: Package not found in Dishonored.IdRemappings.xml. Re-generating Id remapping file might be necessary.", reloaded.Errors(Path.Combine(CookedFolder, "Late.upk")))
    End Sub
End Class
