Imports UPK.Utils.Adapters
Imports UPK.Utils.Adapters.Objects.Properties
Imports UPK.Utils.GamePatches
Imports UPK.Utils.GameProfiles
Imports UPK.Utils.GameProfiles.IdRemappings

''' <summary>
''' Jobs "create a game patch" (PackageCollections.MainViewModel.CreateGamePatchCommand: GamePatchFactory, then
''' each dirty package's ExportGamePatch) and "load an existing patch into the editor" (LoadPatchCommand).
''' </summary>
Public Class GamePatchTests
    Private ReadOnly _calls As ExplorerCalls = ExplorerCalls.Started()

    ''' <summary>GamePatchFactory.CreateGamePatchStub: the four XML files next to the package patches.</summary>
    Private Sub CreateGamePatchStub(gamePatchDirectory As DirectoryInfo, gameComponent As IGameComponent)
        If Not gamePatchDirectory.Exists Then gamePatchDirectory.Create()
        _calls.PackageExtensions.ToXmlFile(Path.Combine(gamePatchDirectory.FullName, PackageExtensions.ExportFileName))
        _calls.ObjectDescriptors.ToXmlFile(Path.Combine(gamePatchDirectory.FullName, UPK.Utils.ObjectDescriptors.ObjectDescriptors.ExportFileName))
        Dim gameFile = Path.Combine(gamePatchDirectory.FullName, Game.ExportFileName)
        gameComponent.Game.ToXmlFile(gameFile)
        ' IdRemappingsManager.GetRemappingFileInfo(gameFile, isTexturePack:=True): beside the game file.
        gameComponent.Game.IdRemappings.ToXmlFile(Path.Combine(gamePatchDirectory.FullName, Path.GetFileNameWithoutExtension(gameFile) & UPK.Utils.UConstants.IdRemappingsFileSuffix))
    End Sub

    ''' <summary>A package written into a Dishonored folder, which is then opened as a game (OpenGameAsync with its id remappings).</summary>
    Private Function WriteInGame(builder As TestPackageBuilder, name As String) As FileInfo
        Return builder.Write(Path.Combine(TestPackages.NewFolder(), "Dishonored", "DishonoredGame\CookedPCConsole", name))
    End Function

    ''' <summary>OpenFolderAsync's LoadPackage for one file of the game, then the package editor of its row.</summary>
    Private Function Open(file As FileInfo) As PackageEditor
        Dim gameFolder = file.Directory.Parent
        Dim game = _calls.DetectGame(gameFolder, False, False).First()
        game.LoadIdRemappings(New GameRemapping())
        Dim gameInstance = UPK.Utils.Installations.GameInstance.Create(gameFolder, game)
        Dim component = gameInstance.ValidComponents.First().Component
        Dim folder = component.Game.AllFolders.First(Function(x) x.GetAllDirectories(gameInstance.GameDir).Any(Function(directory) directory.FullName = file.DirectoryName))
        Return New PackageEditor(_calls.LoadPackage(file, folder, New UPK.Utils.ExternalStorages.ExternalStorageResolver(gameInstance.GameDir, component.Game), component.Game))
    End Function

    Private Shared Function Shown(package As IPackageAdapter, objectName As String) As String()
        Dim export = package.ObjectExports.First(Function(x) x.ObjectName.ToString() = objectName)
        Return package.GetObject(export).ObjectProperties.Take(6).Select(Function(x) $"{x.Name}={x.ValueString}").ToArray()
    End Function

    <Fact>
    Public Sub GamePatchIsWrittenAndLoadsBackWithTheSameEdits()
        Dim file = WriteInGame(EditObjectPropertiesTests.PropertyPackage(), "Props.upk")
        Dim editor = Open(file)
        editor.Names.First(Function(x) x.Value = "Stone").Value = "Granite"
        Dim added = editor.AddName("Added", False)
        Dim engine = editor.ObjectImports.First(Function(x) x.Adapter.Name.ToString() = "Engine")
        editor.AddImport("Engine", "Texture2D", "Wall", -(engine.Index + 1))
        editor.Open("Thing").Rename(added.Index)
        Dim material = editor.Open("Mat")
        material.Edit(Sub() material.Property(Of FObjectIntPropertyAdapter)("Count").UpdateIntValue(42))
        Dim label = material.Property(Of FObjectStrPropertyAdapter)("Label")
        material.Edit(Sub() label.UpdateStringValue("Longer label", False), 7)
        Dim component = editor.Package.PackageFolder.GameComponent
        Dim myMod = New Workspace().MyMod(component)

        CreateGamePatchStub(myMod, component)
        Dim patchFile = editor.ExportGamePatch(myMod)
        Dim fresh = Open(file)
        fresh.LoadPatch(patchFile)
        Dim copy = OpenPackageTests.OpenFile(_calls, fresh.SaveCopy())

        Assert.Equal({"DishonoredGame.CookedPCConsole.Props.upk.PackagePatch", "GameProfile.IdRemappings.xml", "GameProfile.xml", "ObjectDescriptors.xml", "PackageExtensions.xml"},
                     myMod.GetFiles().Select(Function(x) x.Name).OrderBy(Function(x) x, StringComparer.Ordinal))
        Assert.True(fresh.Names.Last().IsNew AndAlso fresh.ObjectImports.Last().IsNew)
        Assert.Equal({"Group1", "Group1\Mat", "Added"}, copy.ObjectExports.Select(Function(x) x.GroupPath))
        Assert.Equal("Package: Engine, Name: Wall, Type: Texture2D, Owner: Imports[2]: Engine (Package)", copy.ObjectImports.Last().ToString())
        Assert.Equal({"Count=42", "Scale=1.5", "bLit=0", "Blend=BLEND_Opaque", "Label=Longer label", "Kind=Granite"}, Shown(copy, "Mat"))
    End Sub

    ''' <summary>
    ''' An edited import is written as an update of an existing entry: the editor's LoadGamePatch refuses it,
    ''' the library's own patcher (IPackageUpdater.ApplyPatch) gives the import the patch entry's values and
    ''' puts the patch's new name after the package's names.
    ''' </summary>
    <Fact>
    Public Sub PatchWithAnEditedImportIsRefusedByTheEditorAndAppliedByThePatcher()
        Dim file = WriteInGame(TestPackages.Sample(), "Sample.upk")
        Dim editor = Open(file)
        Dim import = editor.ObjectImports.First(Function(x) x.Adapter.Name.ToString() = "ObjectRedirector")
        editor.EditImport(import, "Engine", "Class", "Redirector2", import.Adapter.Owner.Value.Index)
        Dim patchFile = editor.ExportGamePatch(New DirectoryInfo(TestPackages.NewFolder()))
        Dim target = Open(file).Package
        Dim patch As New PackagePatch(patchFile.FullName)
        patch.Read(target.Profile)

        Dim thrown = Assert.Throws(Of InvalidOperationException)(Sub() Open(file).LoadPatch(patchFile))
        target.Updater.ApplyPatch(patch)
        Dim copyFile = New FileInfo(Path.Combine(file.DirectoryName, "Patched.upk"))
        target.Updater.Write(copyFile)
        Dim copy = OpenPackageTests.OpenFile(_calls, New FileInfo(copyFile.FullName))

        Assert.Equal((import.Index, False), (patch.ObjectImports.Entries.Single().Index, patch.ObjectImports.Entries.Single().IsNew))
        Assert.Equal("LoadGamePatch: Object import udpate is not supported", thrown.Message)
        Assert.Equal("Redirector2", copy.ObjectExports.Single(Function(x) x.ObjectName.ToString() = "Thing").ClassName)
        Assert.Equal("Redirector2", copy.Names.Names.Last())
    End Sub
End Class
