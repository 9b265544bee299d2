Imports UPK.Explorer.Packages.Dialogs
Imports UPK.Utils.Adapters

''' <summary>
''' Jobs "export an object's binary data" (ExportBinaryDataCommand) and "import object data"
''' (ImportBinaryDataCommand: 002's ObjectImporter with the user's answers to its SelectImportProperties and
''' ImportObjects dialogs).
''' </summary>
Public Class BinaryDataTests

    Public Sub New()
        ExplorerCalls.Start()
    End Sub

    Private Shared Function Open(builder As TestPackageBuilder, name As String) As PackageEditor
        Return ExplorerCalls.OpenFile(builder.Write(Path.Combine(TestPackages.NewFolder(), name)))
    End Function

    ''' <summary>
    ''' ImportBinaryDataCommand on a target of the same class: SelectImportProperties with its default checks
    ''' and the user's picks, ImportObjects with the missing names added (AutoFillNullCommand), FinalizeImport.
    ''' </summary>
    Private Shared Sub ImportBinaryData(target As PackageEditor, objectName As String, fileName As String, Optional keepOriginal As String() = Nothing, Optional dropImported As String() = Nothing)
        target.Confirm(Of SelectImportProperties.MainViewModel)(
            Sub(dialog)
                For Each row In dialog.Properties
                    If If(keepOriginal, {}).Contains(row.PropertyName) Then row.IsOriginalChecked = True
                    If If(dropImported, {}).Contains(row.PropertyName) Then row.IsImportChecked = False
                Next
            End Sub)
        target.Confirm(Of ImportObjects.MainViewModel)(Sub(dialog) ExplorerCalls.Click(dialog.Names.AutoFillNullCommand).Wait())
        target.Open(objectName).ImportBinaryDataAsync(fileName).Wait()
    End Sub

    ''' <summary>The target: a group "Group1" holding the material instance "Target" with its own two properties, and "Other".</summary>
    Private Shared Function TargetPackage() As TestPackageBuilder
        Dim builder As New TestPackageBuilder()
        builder.AddExport("ObjectRedirector", "Other", New Byte() {0, 0, 0, 0, 5, 6, 7, 8})
        Dim group = builder.AddExport("Package", "Group1", {})
        builder.AddExport("MaterialInstanceConstant", "Target", builder.Properties(builder.IntProperty("Count", 1), builder.IntProperty("Extra", 5)), group)
        Return builder
    End Function

    Private Shared Function Shown(package As IPackageAdapter, objectName As String) As String()
        Dim export = package.ObjectExports.First(Function(x) x.ObjectName.ToString() = objectName)
        Return package.GetObject(export).ObjectProperties.Select(Function(x) $"{x.Name}={x.ValueString}").ToArray()
    End Function

    <Fact>
    Public Sub ExportedObjectDataImportsIntoAnotherPackage()
        Dim source = Open(EditObjectPropertiesTests.PropertyPackage(), "Props.upk")
        Dim target = Open(TargetPackage(), "Target.upk")
        Dim names = target.Names.ItemCount

        Dim exported = source.Open("Mat").ExportBinaryData()
        Dim exportedFile = Path.Combine(UPK.Explorer.Utils.Workspace.GetExportBinaryDataFolderPath(source.GameComponent), "Group1.Mat.upkbin")
        ImportBinaryData(target, "Target", exportedFile)
        Dim copy = ExplorerCalls.OpenFile(target.SaveCopy()).Package

        Assert.Equal($"Mat exported to {exportedFile}", exported)
        Assert.Empty(target.Answers)
        ' the source's names that the target lacked were added, the references point at the target's own objects
        Assert.Contains("EBlendMode", target.Names.Items.Skip(names).Select(Function(x) x.Value))
        Assert.Equal(Shown(source.Package, "Mat").Select(Function(x) x.Replace("Exports[0]", "Exports[1]")), Shown(copy, "Target"))
        Assert.Equal({"Other", "Group1", "Group1\Target"}, copy.ObjectExports.Select(Function(x) x.GroupPath))
    End Sub

    ''' <summary>An object of a base type (here a Const) has no property list; its data exports all the same.</summary>
    <Fact>
    Public Sub BaseTypeObjectDataExports()
        Dim builder As New TestPackageBuilder()
        builder.AddExport("Const", "Limit", New Byte() {1, 2, 3, 4})
        Dim source = Open(builder, "Const.upk")

        Dim exportedFile = Path.Combine(UPK.Explorer.Utils.Workspace.GetExportBinaryDataFolderPath(source.GameComponent), "Limit.upkbin")
        Assert.Equal($"Limit exported to {exportedFile}", source.Open("Limit").ExportBinaryData())
        Assert.True(File.Exists(exportedFile))
    End Sub

    ''' <summary>SelectImportProperties: a property kept on the original side stays, one unchecked on the import side is left out, originals left unchecked go.</summary>
    <Fact>
    Public Sub ImportKeepsCheckedOriginalsAndDropsUncheckedImports()
        Dim source = Open(EditObjectPropertiesTests.PropertyPackage(), "Props.upk")
        Dim target = Open(TargetPackage(), "Target.upk")
        source.Open("Mat").ExportBinaryData()

        ImportBinaryData(target, "Target", Path.Combine(UPK.Explorer.Utils.Workspace.GetExportBinaryDataFolderPath(source.GameComponent), "Group1.Mat.upkbin"), keepOriginal:={"Count"}, dropImported:={"Label", "Layers"})
        Dim copy = ExplorerCalls.OpenFile(target.SaveCopy()).Package

        Dim properties = Shown(copy, "Target")
        Assert.Contains("Count=1", properties)
        Assert.DoesNotContain(properties, Function(x) x.StartsWith("Label=") OrElse x.StartsWith("Layers=") OrElse x.StartsWith("Extra="))
        Assert.Contains("Kind=Stone", properties)
    End Sub
End Class
