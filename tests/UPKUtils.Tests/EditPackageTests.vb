Imports UPK.Utils.Adapters
Imports UPK.Utils.Compressions
Imports UPK.Utils.Core

''' <summary>
''' Jobs of the package editor (Packages/MainViewModel and its tables, through PackageEditor): edit names,
''' imports and exports, and save a copy (SaveCommand) that opens again with the changes.
''' </summary>
Public Class EditPackageTests
    Private ReadOnly _calls As ExplorerCalls = ExplorerCalls.Started()

    Private Function Open(Optional flag As CompressionFlag = CompressionFlag.None) As PackageEditor
        Return New PackageEditor(OpenPackageTests.OpenFile(_calls, TestPackages.Sample().Write(Path.Combine(TestPackages.NewFolder(), "Sample.upk"), flag)))
    End Function

    Private Function Reopen(editor As PackageEditor) As IPackageAdapter
        Return OpenPackageTests.OpenFile(_calls, editor.SaveCopy())
    End Function

    Private Shared Function Row(editor As PackageEditor, value As String) As NameRow
        Return editor.Names.First(Function(x) x.Value = value)
    End Function

    Private Shared Function Shown(package As IPackageAdapter, objectName As String) As String()
        Dim export = package.ObjectExports.First(Function(x) x.ObjectName.ToString() = objectName)
        Return package.GetObject(export).ObjectProperties.Select(Function(x) $"{x.Name}={x.ValueString}").ToArray()
    End Function

    <Fact>
    Public Sub EditedAndReplacedNamesSaveIntoCopy()
        Dim editor = Open()
        Row(editor, "Stone").Value = "Granite"
        editor.ReplaceAll("group", "Set")

        Dim copy = Reopen(editor)

        Assert.Equal({"Set1", "Set1\Mat1", "Thing"}, copy.ObjectExports.Select(Function(x) x.GroupPath))
        Assert.Equal({"Count=3", "Scale=1.5", "Kind=Granite"}, Shown(copy, "Mat1"))
        Assert.DoesNotContain("Stone", copy.Names.Names)
    End Sub

    <Fact>
    Public Sub AddedNamesSaveIntoCopy()
        Dim editor = Open()
        Dim count = editor.Names.Count
        editor.AddName("Added", False)
        editor.AddName("Wide", True)

        Dim copy = Reopen(editor)

        Assert.Equal({"Added", "Wide"}, copy.Names.Names.Skip(count))
        Assert.Equal({FStringFormat.ASCII, FStringFormat.Unicode}, copy.Names.NameEntries.Skip(count).Select(Function(x) x.Name.Format))
        Assert.Equal({"Count=3", "Scale=1.5", "Kind=Stone"}, Shown(copy, "Mat1"))
    End Sub

    <Fact>
    Public Sub EditedImportSavesIntoCopy()
        Dim editor = Open()
        Dim import = editor.ObjectImports.First(Function(x) x.Adapter.Name.ToString() = "ObjectRedirector")

        editor.EditImport(import, "Engine", "Class", "Redirector2", import.Adapter.Owner.Value.Index)
        Dim copy = Reopen(editor)

        Assert.Equal("Redirector2", copy.ObjectExports.Single(Function(x) x.ObjectName.ToString() = "Thing").ClassName)
        Assert.Equal("Package: Engine, Name: Redirector2, Type: Class, Owner: Imports[2]: Engine (Package)", copy.ObjectImports(import.Index).ToString())
        Assert.Contains("Redirector2", copy.Names.Names)
    End Sub

    <Fact>
    Public Sub AddedImportSavesIntoCopy()
        Dim editor = Open()
        Dim engine = editor.ObjectImports.First(Function(x) x.Adapter.Name.ToString() = "Engine")

        Dim added = editor.AddImport("Engine", "Texture2D", "Wall", -(engine.Index + 1))
        Dim copy = Reopen(editor)

        Assert.Equal(editor.ObjectImports.Count, copy.ObjectImports.Count())
        Assert.Equal("Package: Engine, Name: Wall, Type: Texture2D, Owner: Imports[2]: Engine (Package)", copy.ObjectImports(added.Index).ToString())
        Assert.Equal({"Group1", "Group1\Mat1", "Thing"}, copy.ObjectExports.Select(Function(x) x.GroupPath))
    End Sub

    ''' <summary>Objects tab: Rename, Delete and Restore go through the exports table (IObjectExportManager); Delete empties the object on save.</summary>
    <Fact>
    Public Sub RenamedDeletedAndRestoredExportsSaveIntoCopy()
        Dim editor = Open()
        editor.Open("Thing").Rename(Row(editor, "Stone").Index, 2)
        Dim group = editor.Open("Group1")
        group.Delete()
        group.Restore()
        Dim material = editor.Open("Mat1")
        Dim matData = material.Adapter.ExportObject.SerializedData
        material.Delete()

        Dim copyFile = editor.SaveCopy()
        Dim copy = OpenPackageTests.OpenFile(_calls, copyFile)

        Assert.Equal({"Group1", "None", "Stone_1"}, copy.ObjectExports.Select(Function(x) x.ObjectName.ToString()))
        Assert.Equal(0L, copy.ObjectExports(1).SerializedData.Size)
        Assert.True(copy.ObjectExports(1).Group.IsNull)
        ' the deleted object's bytes are zeroed in place
        Dim bytes = File.ReadAllBytes(copyFile.FullName)
        Assert.All(bytes.Skip(CInt(matData.Offset)).Take(CInt(matData.Size)), Sub(x) Assert.Equal(0, x))
    End Sub

    <Fact>
    Public Sub CopyOfACompressedPackageOpensWithTheChanges()
        Dim editor = Open(CompressionFlag.LZO)
        Row(editor, "Stone").Value = "Granite"
        editor.AddName("Added", False)
        editor.Open("Thing").Rename(Row(editor, "Added").Index)

        Dim copy = Reopen(editor)

        Assert.True(copy.IsCompressed)
        Assert.Equal({"Group1", "Group1\Mat1", "Added"}, copy.ObjectExports.Select(Function(x) x.GroupPath))
        Assert.Equal({"Count=3", "Scale=1.5", "Kind=Granite"}, Shown(copy, "Mat1"))
    End Sub

    ''' <summary>UpdateTables with a negative size difference rewrites the table where it is, nothing moves.</summary>
    <Fact>
    Public Sub ShrunkNameTableIsRewrittenInPlace()
        Dim editor = Open()
        Row(editor, "Stone").Value = "S"

        Dim copyFile = editor.SaveCopy()
        Dim copy = OpenPackageTests.OpenFile(_calls, copyFile)

        Assert.Equal(-4, editor.SizeDiff(editor.Names, 0))
        Assert.Equal(editor.Package.FileInfo.Length, copyFile.Length)
        Assert.Equal(editor.Package.ObjectExports.Select(Function(x) x.SerializedData.Offset), copy.ObjectExports.Select(Function(x) x.SerializedData.Offset))
        Assert.Equal({"Count=3", "Scale=1.5", "Kind=S"}, Shown(copy, "Mat1"))
    End Sub
End Class
