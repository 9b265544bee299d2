Imports UPK.Explorer.Packages
Imports UPK.Explorer.Packages.Dialogs
Imports UPK.Utils.Adapters
Imports UPK.Utils.Compressions
Imports UPK.Utils.Core

''' <summary>
''' Jobs of the package editor (Packages/MainViewModel and its tables, through PackageEditor): edit names,
''' imports and exports, and save a copy (SaveCommand) that opens again with the changes.
''' </summary>
Public Class EditPackageTests

    ''' <summary>
    ''' xUnit makes a new instance of the class for each test, so the explorer is started before
    ''' every test.
    ''' </summary>
    Public Sub New()
        ExplorerCalls.Start()
    End Sub

    ''' <summary>
    ''' Each call writes the sample package into a fresh folder, using the given compression, and
    ''' opens it.
    ''' </summary>
    Private Shared Function Open(Optional flag As CompressionFlag = CompressionFlag.None) As PackageEditor
        Return ExplorerCalls.OpenFile(TestPackages.Sample().Write(Path.Combine(TestPackages.NewFolder(), "Sample.upk"), flag))
    End Function

    ''' <summary>
    ''' Saves the edits as a copy and reopens it, so assertions see the file on disk rather than the
    ''' editor's state.
    ''' </summary>
    Private Shared Function Reopen(editor As PackageEditor) As IPackageAdapter
        Return ExplorerCalls.OpenFile(editor.SaveCopy()).Package
    End Function

    ''' <summary>
    ''' First throws if no row holds this value, so an edited row has to be looked up by its new
    ''' text.
    ''' </summary>
    Private Shared Function Row(editor As PackageEditor, value As String) As NameViewModel
        Return editor.Names.Items.First(Function(x) x.Value = value)
    End Function

    Private Shared Function Shown(package As IPackageAdapter, objectName As String) As String()
        Dim export = package.ObjectExports.First(Function(x) x.ObjectName.ToString() = objectName)
        Return package.GetObject(export).ObjectProperties.Select(Function(x) $"{x.Name}={x.ValueString}").ToArray()
    End Function

    ''' <summary>AddCommand of the names tab with the CreateName dialog filled in.</summary>
    Friend Shared Function AddName(editor As PackageEditor, value As String, isUnicode As Boolean) As NameViewModel
        ' The dialog answer is registered before AddCommand is clicked, because the click opens
        ' CreateName. The new row ends up last.
        editor.Confirm(Of CreateNameViewModel)(Sub(dialog)
                                                   dialog.Value = value
                                                   dialog.IsUnicode = isUnicode
                                               End Sub)
        ExplorerCalls.Click(editor.Names.AddCommand).Wait()
        Return editor.Names.Items.Last()
    End Function

    ''' <summary>AddCommand of the imports tab: the texts typed in, the owner picked among the imports.</summary>
    Friend Shared Function AddImport(editor As PackageEditor, packageName As String, typeName As String, name As String, owner As String) As ObjectImportViewModel
        ' The owner picker's answer is registered inside this answer, because the dialog's
        ' EditOwnerCommand is what opens that picker.
        editor.Confirm(Of CreateObjectImportViewModel)(Sub(dialog)
                                                           dialog.PackageValueString = packageName
                                                           dialog.TypeValueString = typeName
                                                           dialog.NameValueString = name
                                                           editor.Confirm(Of SelectObjectReferences.MainViewModel)(
                                                               Sub(picker)
                                                                   ' Switching to imports first makes Content the
                                                                   ' import list that the cast below expects.
                                                                   picker.IsImport = True
                                                                   Dim importList = DirectCast(picker.Content, SelectObjectReferences.SelectObjectImportViewModel)
                                                                   importList.SelectedItem = importList.Items.First(Function(x) x.Name = owner)
                                                               End Sub)
                                                           ExplorerCalls.Click(dialog.EditOwnerCommand).Wait()
                                                       End Sub)
        ExplorerCalls.Click(editor.ObjectImports.AddCommand).Wait()
        Return editor.ObjectImports.Items.Last()
    End Function

    ''' <summary>EditCommand of an import row with the name typed anew.</summary>
    Friend Shared Sub RenameImport(editor As PackageEditor, import As ObjectImportViewModel, name As String)
        editor.Confirm(Of CreateObjectImportViewModel)(Sub(dialog) dialog.NameValueString = name)
        ExplorerCalls.Click(import.EditCommand).Wait()
    End Sub

    ''' <summary>RenameCommand of an object, with a name and a number picked in SelectNames.</summary>
    Friend Shared Sub Rename(editor As PackageEditor, objectName As String, name As String, Optional suffix As Integer = 0)
        ' The pick is arranged before RenameAsync opens SelectNames. A suffix of 2 shows as
        ' "Stone_1".
        editor.PickName(name, suffix)
        editor.Open(objectName).RenameAsync().Wait()
    End Sub

    <Fact>
    Public Sub EditedAndReplacedNamesSaveIntoCopy()
        Dim editor = Open()
        Row(editor, "Stone").Value = "Granite"
        ' The undo brings back "Thing", which the expected exports confirm.
        Row(editor, "Thing").Value = "Post"
        ExplorerCalls.Click(Row(editor, "Post").UndoCommand).Wait()
        ' The lower-case filter still matches "Group1", and replacing that match gives "Set1".
        editor.Names.SearchFilter = "group"
        editor.Names.ReplaceString = "Set"

        ExplorerCalls.Click(editor.Names.ReplaceAllCommand).Wait()
        Dim copy = Reopen(editor)

        Assert.Equal({"Set1", "Set1\Mat1", "Thing"}, copy.ObjectExports.Select(Function(x) x.GroupPath))
        Assert.Equal({"Count=3", "Scale=1.5", "Kind=Granite"}, Shown(copy, "Mat1"))
        ' "Stone" was edited in place, not added, so the old value is gone from the copy.
        Assert.DoesNotContain("Stone", copy.Names.Names)
    End Sub

    <Fact>
    Public Sub AddedNamesSaveIntoCopy()
        Dim editor = Open()
        ' The count is taken before adding names, so Skip(count) leaves only the new entries.
        Dim count = editor.Names.ItemCount
        AddName(editor, "Added", False)
        AddName(editor, "Wide", True)
        AddName(editor, "Dropped", False)
        ' Undoing the last added row drops "Dropped", so only "Added" and "Wide" get saved.
        ExplorerCalls.Click(editor.Names.Items.Last().UndoCommand).Wait()

        Dim copy = Reopen(editor)

        Assert.Equal({"Added", "Wide"}, copy.Names.Names.Skip(count))
        ' isUnicode False gives ASCII and True gives Unicode.
        Assert.Equal({FStringFormat.ASCII, FStringFormat.Unicode}, copy.Names.NameEntries.Skip(count).Select(Function(x) x.Name.Format))
        Assert.Equal({"Count=3", "Scale=1.5", "Kind=Stone"}, Shown(copy, "Mat1"))
    End Sub

    <Fact>
    Public Sub EditedImportSavesIntoCopy()
        Dim editor = Open()
        Dim import = editor.ObjectImports.Items.First(Function(x) x.Name = "ObjectRedirector")

        RenameImport(editor, import, "Redirector2")
        Dim copy = Reopen(editor)

        ' Thing's class name follows the renamed import, so the export refers to the import row
        ' rather than to a copy of the name.
        Assert.Equal("Redirector2", copy.ObjectExports.Single(Function(x) x.ObjectName.ToString() = "Thing").ClassName)
        ' The import keeps its index, and its owner is unchanged.
        Assert.Equal("Package: Core, Name: Redirector2, Type: Class, Owner: Imports[2]: Engine (Package)", copy.ObjectImports(import.Index).ToString())
        Assert.Contains("Redirector2", copy.Names.Names)
    End Sub

    <Fact>
    Public Sub AddedImportSavesIntoCopy()
        Dim editor = Open()

        ' The owner is picked by name among the existing imports.
        Dim added = AddImport(editor, "Engine", "Texture2D", "Wall", "Engine")
        Dim copy = Reopen(editor)

        ' Every row in the imports table, including the added one, is saved.
        Assert.Equal(editor.ObjectImports.ItemCount, copy.ObjectImports.Count())
        Assert.Equal("Package: Engine, Name: Wall, Type: Texture2D, Owner: Imports[2]: Engine (Package)", copy.ObjectImports(added.Index).ToString())
        ' Adding an import leaves the exports as they were.
        Assert.Equal({"Group1", "Group1\Mat1", "Thing"}, copy.ObjectExports.Select(Function(x) x.GroupPath))
    End Sub

    ''' <summary>Objects tab: Rename, Delete and Restore go through the exports table (IObjectExportManager); Delete empties the object on save.</summary>
    <Fact>
    Public Sub RenamedDeletedAndRestoredExportsSaveIntoCopy()
        Dim editor = Open()
        Rename(editor, "Thing", "Stone", 2)
        Dim group = editor.Open("Group1")
        ' A delete followed by a restore leaves Group1 unchanged in the copy.
        group.Delete()
        group.Restore()
        Dim material = editor.Open("Mat1")
        ' The offset and size are taken before the delete, so the copy's bytes at that spot can be
        ' checked.
        Dim matData = material.Adapter.ExportObject.SerializedData
        material.Delete()

        Dim copyFile = editor.SaveCopy()
        Dim copy = ExplorerCalls.OpenFile(copyFile).Package

        ' The deleted Mat1 stays at index 1 under the name "None", so later indexes don't shift.
        Assert.Equal({"Group1", "None", "Stone_1"}, copy.ObjectExports.Select(Function(x) x.ObjectName.ToString()))
        Assert.Equal(0L, copy.ObjectExports(1).SerializedData.Size)
        Assert.True(copy.ObjectExports(1).Group.IsNull)
        ' the deleted object's bytes are zeroed in place
        Dim bytes = File.ReadAllBytes(copyFile.FullName)
        Assert.All(bytes.Skip(CInt(matData.Offset)).Take(CInt(matData.Size)), Sub(x) Assert.Equal(0, x))
    End Sub

    <Fact>
    Public Sub CopyOfACompressedPackageOpensWithTheChanges()
        ' Exercises the same edits on an LZO-compressed package.
        Dim editor = Open(CompressionFlag.LZO)
        Row(editor, "Stone").Value = "Granite"
        AddName(editor, "Added", False)
        ' "Added" has to be in the names table before the picker can choose it.
        Rename(editor, "Thing", "Added")

        Dim copy = Reopen(editor)

        ' The copy stays compressed.
        Assert.True(copy.IsCompressed)
        Assert.Equal({"Group1", "Group1\Mat1", "Added"}, copy.ObjectExports.Select(Function(x) x.GroupPath))
        Assert.Equal({"Count=3", "Scale=1.5", "Kind=Granite"}, Shown(copy, "Mat1"))
    End Sub

    ''' <summary>UpdateTables with a negative size difference rewrites the table where it is, nothing moves.</summary>
    <Fact>
    Public Sub ShrunkNameTableIsRewrittenInPlace()
        Dim editor = Open()
        ' "Stone" becomes "S", four characters shorter, so SizeDiff is -4.
        Row(editor, "Stone").Value = "S"

        Assert.Equal(-4, editor.Names.SizeDiff)
        Dim copyFile = editor.SaveCopy()
        Dim copy = ExplorerCalls.OpenFile(copyFile).Package

        ' Same file length and same export offsets, so nothing after the names table moved.
        Assert.Equal(editor.Package.FileInfo.Length, copyFile.Length)
        Assert.Equal(editor.Package.ObjectExports.Select(Function(x) x.SerializedData.Offset), copy.ObjectExports.Select(Function(x) x.SerializedData.Offset))
        Assert.Equal({"Count=3", "Scale=1.5", "Kind=S"}, Shown(copy, "Mat1"))
    End Sub

    ''' <summary>A data block asked to take bytes at an offset past its end keeps its data and returns them all.</summary>
    <Fact>
    Public Sub InsertPastABlockKeepsItsData()
        ' Offset 104 is 100 plus the four data bytes, just past this block's data.
        Dim block As New UPK.Utils.Data.Blocks.DiskUncompressedDataBlock(New FileInfo("Sample.upk"), 0, 4, 100, Nothing, "Sample", {1, 2, 3, 4})

        ' The inserted bytes come back unchanged, and the block's own four bytes are written as
        ' before.
        Assert.Equal(New Byte() {9}, block.InsertData(104, {9}, Nothing))
        Assert.Equal(New Byte() {1, 2, 3, 4}, block.GetWriteData())
    End Sub
End Class
