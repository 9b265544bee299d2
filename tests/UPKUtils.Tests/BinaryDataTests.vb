Imports UPK.Utils.Adapters
Imports UPK.Utils.BinaryExports

''' <summary>
''' Jobs "export an object's binary data" (ExportBinaryDataCommand: GetBinaryDataExport(...).Write into the
''' workspace's ObjectBinaryData folder) and "import object data" (ImportBinaryDataCommand: ObjectImporter's
''' LoadBinaryDataExport, GetImportRemappings and FinalizeImport with the choices of their dialogs).
''' </summary>
Public Class BinaryDataTests
    Private ReadOnly _calls As ExplorerCalls = ExplorerCalls.Started()
    Private ReadOnly _workspace As New Workspace()

    Private Function Open(builder As TestPackageBuilder, name As String) As PackageEditor
        Return New PackageEditor(OpenPackageTests.OpenFile(_calls, builder.Write(Path.Combine(TestPackages.NewFolder(), name))))
    End Function

    ''' <summary>ExportBinaryDataCommand: the object's data to ObjectBinaryData\&lt;object id&gt;.upkbin.</summary>
    Private Function ExportBinaryData(editor As PackageEditor, objectName As String) As FileInfo
        Dim adapter = editor.Open(objectName).Adapter
        Dim folder = Path.Combine(_workspace.GameWorkingFolder(editor.Package.PackageFolder.GameComponent.Game), "ObjectBinaryData")
        Directory.CreateDirectory(folder)
        Dim filePath = Path.Combine(folder, adapter.ObjectId.GetFileName(UPK.Utils.UConstants.BinaryExportExtension))
        adapter.GetBinaryDataExport(filePath).Write()
        Return New FileInfo(filePath)
    End Function

    ''' <summary>
    ''' ImportBinaryDataCommand on a target of the same class: SelectImportProperties with its default checks
    ''' plus the user's picks, ImportObjects with its automatic matches, FinalizeImport.
    ''' Returns the import report.
    ''' </summary>
    Private Shared Function ImportBinaryData(editor As PackageEditor, target As ObjectDetail, fileName As String, Optional keepOriginal As String() = Nothing, Optional dropImported As String() = Nothing) As KeyValuePair(Of String, String)()
        Dim file As New ObjectBinaryDataExport(fileName)
        file.Read()
        Dim adapter = target.Adapter

        ' 1. LoadBinaryDataExport: PropertyImportViewModel starts with the imported side checked when it has the property.
        Dim loaded = adapter.LoadBinaryDataExport(file)
        Dim originals = loaded.OriginalProperties.Select(Function(x) x.Name).ToArray()
        Dim imported = loaded.ImportProperties.Select(Function(x) x.Name).ToArray()
        Dim rows = originals.Concat(imported).Distinct().Select(Function(x) (Name:=x,
            Original:=If(keepOriginal, {}).Contains(x) OrElse (loaded.DefaultExclusions.Contains(x) AndAlso originals.Contains(x)),
            Import:=imported.Contains(x) AndAlso Not If(keepOriginal, {}).Contains(x) AndAlso Not If(dropImported, {}).Contains(x))).ToArray()
        Dim preserved = rows.Where(Function(x) x.Original).Select(Function(x) x.Name).ToArray()
        adapter.RemoveProperties(rows.Where(Function(x) Not x.Import).Select(Function(x) x.Name).ToArray())

        ' 2. GetImportRemappings: names and references the imported data uses, matched as the ImportObjects dialog does.
        Dim nameIndices = adapter.GetNameIndices(file.Profile)
        Dim nameRemappings = file.NameEntries.Where(Function(nameEntry) nameIndices.Any(Function(index) index.NameIndex = nameEntry.Index)).Select(
            Function(nameEntry) New NameEntryRemapping(nameEntry.Index, If(editor.Package.Names.HasName(nameEntry.StringValue), editor.Package.Names.GetIndex(nameEntry.StringValue), editor.CreateName(nameEntry.StringValue)))).ToArray()
        Dim references = adapter.GetObjectReferences(file.Profile)
        Dim referenceRemappings = file.ObjectReferences.Where(Function(referenceEntry) references.Any(Function(reference) reference.Index = referenceEntry.Index)).Select(
            Function(referenceEntry) ObjectReferenceEntryRemapping.FromObjectReference(referenceEntry.Index, AutoComplete(editor.Package, referenceEntry))).ToArray()
        Dim remapper As New ReferenceRemapper(nameRemappings, referenceRemappings, adapter.ExportObject.ObjectName.ToString())

        ' 3. FinalizeImport: the kept original properties come back; an "Error" entry fails the import.
        Dim report = adapter.FinalizeObjectImport(loaded.OriginalProperties.Where(Function(x) preserved.Contains(x.Name)).ToArray(), loaded.ImportedPropertiesSize, remapper, file.Profile).ToArray()
        If Not report.Any(Function(x) x.Key = "Error") Then target.SetIsDirty()
        Return report
    End Function

    ''' <summary>ObjectReferenceViewModel.TryAutoComplete: the one export of that name and class.</summary>
    Private Shared Function AutoComplete(package As IPackageAdapter, source As ObjectReferenceEntryExport) As Integer
        Return package.ObjectExports.Single(Function(x) x.ObjectName.ToString() = source.ObjectName AndAlso x.ClassName = source.ClassName).Index + 1
    End Function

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
        Dim names = target.Names.Count

        Dim exported = ExportBinaryData(source, "Mat")
        Dim report = ImportBinaryData(target, target.Open("Target"), exported.FullName)
        Dim copy = OpenPackageTests.OpenFile(_calls, target.SaveCopy())

        Assert.Equal(Path.Combine(_workspace.GameWorkingFolder(source.Package.PackageFolder.GameComponent.Game), "ObjectBinaryData", "Group1.Mat.upkbin"), exported.FullName)
        Assert.Empty(report)
        ' the source's names that the target lacked were added, the references point at the target's own objects
        Assert.Contains("EBlendMode", target.Names.Skip(names).Select(Function(x) x.Value))
        Assert.Equal(Shown(source.Package, "Mat").Select(Function(x) x.Replace("Exports[0]", "Exports[1]")), Shown(copy, "Target"))
        Assert.Equal({"Other", "Group1", "Group1\Target"}, copy.ObjectExports.Select(Function(x) x.GroupPath))
        Assert.Equal({"Other"}, copy.ObjectExports.Take(1).Select(Function(x) x.ObjectName.ToString()))
    End Sub

    ''' <summary>SelectImportProperties: a property kept on the original side stays, one unchecked on the import side is left out, originals left unchecked go.</summary>
    <Fact>
    Public Sub ImportKeepsCheckedOriginalsAndDropsUncheckedImports()
        Dim source = Open(EditObjectPropertiesTests.PropertyPackage(), "Props.upk")
        Dim target = Open(TargetPackage(), "Target.upk")
        Dim exported = ExportBinaryData(source, "Mat")

        Dim report = ImportBinaryData(target, target.Open("Target"), exported.FullName, keepOriginal:={"Count"}, dropImported:={"Label", "Layers"})
        Dim copy = OpenPackageTests.OpenFile(_calls, target.SaveCopy())

        Assert.Empty(report)
        Dim properties = Shown(copy, "Target")
        Assert.Contains("Count=1", properties)
        Assert.DoesNotContain(properties, Function(x) x.StartsWith("Label=") OrElse x.StartsWith("Layers=") OrElse x.StartsWith("Extra="))
        Assert.Contains("Kind=Stone", properties)
    End Sub
End Class
