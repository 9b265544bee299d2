Imports UPK.Explorer.Packages.Objects.ValueEditors.SimpleTypes
Imports UPK.Explorer.Utils
Imports UPK.Utils.Adapters
Imports UPK.Utils.GamePatches
Imports UPK.Utils.GameProfiles.IdRemappings

''' <summary>
''' Jobs "create a game patch" (PackageCollections.MainViewModel.CreateGamePatchCommand: GamePatchFactory, then
''' each dirty package's ExportGamePatch) and "load an existing patch into the editor" (LoadPatchCommand).
''' </summary>
Public Class GamePatchTests

    ''' <summary>
    ''' Runs the explorer's start job so that game detection and the object descriptors work in
    ''' every test.
    ''' </summary>
    Public Sub New()
        ExplorerCalls.Start()
    End Sub

    ''' <summary>A package written into a Dishonored folder, which is then opened as a game (OpenGameAsync with its id remappings).</summary>
    Private Shared Function WriteInGame(builder As TestPackageBuilder, name As String) As FileInfo
        ' Under this path the package's folder is DishonoredGame\CookedPCConsole inside a
        ' Dishonored folder. Open then treats the package folder's parent as the game folder.
        Return builder.Write(Path.Combine(TestPackages.NewFolder(), "Dishonored", "DishonoredGame\CookedPCConsole", name))
    End Function

    ''' <summary>OpenFolderAsync's LoadPackage for one file of the game, then the package editor of its row.</summary>
    Private Shared Function Open(file As FileInfo) As PackageEditor
        Dim gameFolder = file.Directory.Parent
        ' First throws if no profile is detected in the game folder.
        Dim game = UPK.Explorer.Utils.GameProfiles.DetectGame(gameFolder, False, False).First()
        ' Id remappings are loaded before the game instance is created from the profile.
        game.LoadIdRemappings(New GameRemapping())
        Dim gameInstance = UPK.Utils.Installations.GameInstance.Create(gameFolder, game)
        Dim component = gameInstance.ValidComponents.First().Component
        ' Picks the profile folder whose directories under the game folder include the package's
        ' own directory, comparing full paths exactly.
        Dim folder = component.Game.AllFolders.First(Function(x) x.GetAllDirectories(gameInstance.GameDir).Any(Function(directory) directory.FullName = file.DirectoryName))
        Dim resolver As New UPK.Utils.ExternalStorages.ExternalStorageResolver(gameInstance.GameDir, component.Game)
        Return New PackageEditor(ExplorerCalls.LoadPackage(file, folder, resolver, component.Game), component, resolver, Nothing)
    End Function

    Private Shared Function Shown(package As IPackageAdapter, objectName As String) As String()
        Dim export = package.ObjectExports.First(Function(x) x.ObjectName.ToString() = objectName)
        ' Only the first six properties are turned into Name=ValueString text, which is the form
        ' the asserts compare. First throws if no export has the given name.
        Return package.GetObject(export).ObjectProperties.Take(6).Select(Function(x) $"{x.Name}={x.ValueString}").ToArray()
    End Function

    <Fact>
    Public Sub GamePatchIsWrittenAndLoadsBackWithTheSameEdits()
        Dim file = WriteInGame(EditObjectPropertiesTests.PropertyPackage(), "Props.upk")
        Dim editor = Open(file)
        ' Changing the name-table entry "Stone" to "Granite" alters every value that uses that
        ' name, which is why Mat's Kind later reads Granite.
        editor.Names.Items.First(Function(x) x.Value = "Stone").Value = "Granite"
        EditPackageTests.AddName(editor, "Added", False)
        EditPackageTests.AddImport(editor, "Engine", "Texture2D", "Wall", "Engine")
        EditPackageTests.Rename(editor, "Thing", "Added")
        Dim material = editor.Open("Mat")
        material.Editor(Of IntViewModel)("Count").IntValue = 42
        material.Editor(Of StringViewModel)("Label").StringValue = "Longer label"
        ' The patch and its profile files go into the folder that the workspace gives as the
        ' texture pack export path of this game component.
        Dim myMod = New DirectoryInfo(Workspace.GetExportTexturePackFolderPath(editor.GameComponent))

        GamePatchFactory.CreateGamePatchStub(myMod, editor.GameComponent)
        Dim patchFile = editor.ExportGamePatch(myMod)
        ' A fresh editor on the unedited file loads the patch. Its saved copy is then reopened, so
        ' the asserts check what was written to disk, not the editor's memory.
        Dim fresh = Open(file)
        fresh.LoadPatch(patchFile)
        Dim copy = ExplorerCalls.OpenFile(fresh.SaveCopy()).Package

        Assert.Equal({"DishonoredGame.CookedPCConsole.Props.upk.PackagePatch", "GameProfile.IdRemappings.xml", "GameProfile.xml", "ObjectDescriptors.xml", "PackageExtensions.xml"},
                     myMod.GetFiles().Select(Function(x) x.Name).OrderBy(Function(x) x, StringComparer.Ordinal))
        ' The added name and the added import come back flagged as new entries, not as updates of
        ' existing ones.
        Assert.True(fresh.Names.Items.Last().IsNew AndAlso fresh.ObjectImports.Items.Last().IsNew)
        ' Thing, renamed to Added, keeps its position as the last export, and the group paths show
        ' the rename.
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
        ' This import supplies the class of export Thing, as the ClassName assert below shows.
        Dim import = editor.ObjectImports.Items.First(Function(x) x.Name = "ObjectRedirector")
        EditPackageTests.RenameImport(editor, import, "Redirector2")
        Dim patchFile = editor.ExportGamePatch(New DirectoryInfo(TestPackages.NewFolder()))
        ' A separate open of the same file is the patcher's target, and the patch is read with
        ' that target's profile.
        Dim target = Open(file).Package
        Dim patch As New PackagePatch(patchFile.FullName)
        patch.Read(target.Profile)

        ' The refused load runs on yet another open of the file, so the target package is not
        ' touched by it.
        Dim thrown = Assert.Throws(Of InvalidOperationException)(Sub() Open(file).LoadPatch(patchFile))
        target.Updater.ApplyPatch(patch)
        Dim copyFile = New FileInfo(Path.Combine(file.DirectoryName, "Patched.upk"))
        target.Updater.Write(copyFile)
        Dim copy = ExplorerCalls.OpenFile(New FileInfo(copyFile.FullName)).Package

        ' A single import entry carrying the edited import's own index and IsNew False marks the
        ' edit as an update, which is what the editor refuses.
        Assert.Equal((import.Index, False), (patch.ObjectImports.Entries.Single().Index, patch.ObjectImports.Entries.Single().IsNew))
        Assert.Equal("LoadGamePatch: Object import udpate is not supported", thrown.Message)
        Assert.Equal("Redirector2", copy.ObjectExports.Single(Function(x) x.ObjectName.ToString() = "Thing").ClassName)
        ' The patcher adds the patch's new name after the package's existing names.
        Assert.Equal("Redirector2", copy.Names.Names.Last())
    End Sub
End Class
