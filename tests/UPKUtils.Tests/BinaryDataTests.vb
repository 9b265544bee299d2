Imports UPK.Utils.Adapters
Imports UPK.Utils.BinaryExports

''' <summary>
''' Jobs "export an object's binary data" (ExportBinaryDataCommand: GetBinaryDataExport(...).Write into the
''' workspace's ObjectBinaryData folder) and "import object data" (ImportBinaryDataCommand: ObjectImporter's
''' LoadBinaryDataExport, GetImportRemappings and FinalizeImport with the choices of their dialogs).
''' </summary>
Public Class BinaryDataTests
    Private ReadOnly _calls As ExplorerCalls = ExplorerCalls.Started()
    Private ReadOnly _ws As New Workspace()

    Private Function Open(b As TestPackageBuilder, name As String) As PackageEditor
        Return New PackageEditor(OpenPackageTests.OpenFile(_calls, b.Write(Path.Combine(TestPackages.NewFolder(), name))))
    End Function

    ''' <summary>ExportBinaryDataCommand: the object's data to ObjectBinaryData\&lt;object id&gt;.upkbin.</summary>
    Private Function ExportBinaryData(editor As PackageEditor, objectName As String) As FileInfo
        Dim adapter = editor.Open(objectName).Adapter
        Dim folder = Path.Combine(_ws.GameWorkingFolder(editor.Package.PackageFolder.GameComponent.Game), "ObjectBinaryData")
        Directory.CreateDirectory(folder)
        Dim filePath = Path.Combine(folder, adapter.ObjectId.GetFileName(UPK.Utils.UConstants.BinaryExportExtension))
        adapter.GetBinaryDataExport(filePath).Write()
        Return New FileInfo(filePath)
    End Function

    ''' <summary>
    ''' ImportBinaryDataCommand on a target of the same class: SelectImportProperties with its default checks
    ''' plus the user's picks, ImportObjects with its automatic matches and both AutoFillNull commands, FinalizeImport.
    ''' Returns the import report.
    ''' </summary>
    Private Shared Function ImportBinaryData(editor As PackageEditor, target As ObjectDetail, fileName As String, Optional keepOriginal As String() = Nothing, Optional dropImported As String() = Nothing) As KeyValuePair(Of String, String)()
        Dim file As New ObjectBinaryDataExport(fileName)
        file.Read()
        If file.ObjectClassName <> target.Adapter.ExportObject.ClassName Then Throw New InvalidOperationException("class mismatch")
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
        Dim nameRemappings = file.NameEntries.Where(Function(ne) nameIndices.Any(Function(ni) ni.NameIndex = ne.Index)).Select(
            Function(ne) New NameEntryRemapping(ne.Index, If(editor.Package.Names.HasName(ne.StringValue), editor.Package.Names.GetIndex(ne.StringValue), editor.CreateName(ne.StringValue)))).ToArray()
        Dim references = adapter.GetObjectReferences(file.Profile)
        Dim referenceRemappings = file.ObjectReferences.Where(Function(oe) references.Any(Function(r) r.Index = oe.Index)).Select(
            Function(oe) ObjectReferenceEntryRemapping.FromObjectReference(oe.Index, AutoComplete(editor.Package, oe, adapter.ExportObject.Group?.ReferenceName))).ToArray()
        Dim remapper As New ReferenceRemapper(nameRemappings, referenceRemappings, adapter.ExportObject.ObjectName.ToString())

        ' 3. FinalizeImport: the kept original properties come back; an "Error" entry fails the import.
        Dim report = adapter.FinalizeObjectImport(loaded.OriginalProperties.Where(Function(x) preserved.Contains(x.Name)).ToArray(), loaded.ImportedPropertiesSize, remapper, file.Profile).ToArray()
        If Not report.Any(Function(x) x.Key = "Error") Then target.SetIsDirty()
        Return report
    End Function

    ''' <summary>ObjectReferenceViewModel.TryAutoComplete, then AutoSetNull (0) when nothing matched.</summary>
    Private Shared Function AutoComplete(package As IPackageAdapter, source As ObjectReferenceEntryExport, parentPackageName As String) As Integer
        Dim exports = package.ObjectExports.Where(Function(x) x.ObjectName.ToString() = source.ObjectName AndAlso x.ClassName = source.ClassName).ToArray()
        If exports.Any() Then
            If exports.Length = 1 Then Return exports(0).Index + 1
            Dim inParent = exports.Where(Function(x) String.Compare(x.Group?.ReferenceName, parentPackageName) = 0).ToArray()
            Return If(inParent.Length = 1, inParent(0).Index + 1, 0)
        End If
        Dim importList = package.ObjectImports.ToList()
        Dim matches = importList.Where(Function(x) x.Name.ToString() = source.ObjectName AndAlso x.TypeName.ToString() = source.ClassName).ToArray()
        Return If(matches.Length = 1, -(importList.IndexOf(matches(0)) + 1), 0)
    End Function

    ''' <summary>The target: a group "Group1" holding the material instance "Target" with its own two properties, and "Other".</summary>
    Private Shared Function TargetPackage() As TestPackageBuilder
        Dim b As New TestPackageBuilder()
        b.AddExport("ObjectRedirector", "Other", New Byte() {0, 0, 0, 0, 5, 6, 7, 8})
        Dim group = b.AddExport("Package", "Group1", {})
        b.AddExport("MaterialInstanceConstant", "Target", b.Props(b.IntProp("Count", 1), b.IntProp("Extra", 5)), group)
        Return b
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

        Assert.Equal(Path.Combine(_ws.GameWorkingFolder(source.Package.PackageFolder.GameComponent.Game), "ObjectBinaryData", "Group1.Mat.upkbin"), exported.FullName)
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
        Dim props = Shown(copy, "Target")
        Assert.Contains("Count=1", props)
        Assert.DoesNotContain(props, Function(x) x.StartsWith("Label=") OrElse x.StartsWith("Layers=") OrElse x.StartsWith("Extra="))
        Assert.Contains("Kind=Stone", props)
    End Sub
End Class
