Imports UPK.Utils.Adapters
Imports UPK.Utils.Adapters.Objects
Imports UPK.Utils.Adapters.Updaters.Results
Imports UPK.Utils.BinaryExports
Imports UPK.Utils.Core
Imports UPK.Utils.GamePatches
Imports UPK.Utils.Packages

''' <summary>
''' The 003 calls of 002's package editor, row by row as its view models make them (002 is a Windows
''' program the tests cannot reference): Packages/MainViewModel (SaveCommand, ExportGamePatch,
''' LoadPatchCommand), NamesViewModel, ObjectImportsViewModel, ObjectExportsViewModel, ObjectCollection and
''' Objects/MainViewModel. Dialogs are replaced by their results; tables are built at once instead of lazily.
''' </summary>
Public Class PackageEditor
    Public ReadOnly Property Package As IPackageAdapter
    Public ReadOnly Property Names As New List(Of NameRow)
    Public ReadOnly Property ObjectImports As New List(Of ImportRow)
    Public ReadOnly Property ObjectExports As New List(Of ExportRow)
    ''' <summary>The details opened in the Objects tab; Nothing until the tab exists (ObjectCollection).</summary>
    Public Property Objects As List(Of ObjectDetail)
    Private ReadOnly _totals As Long()

    Public Sub New(package As IPackageAdapter)
        Me.Package = package
        Dim header = DirectCast(package, IPackageHeaderAdapter)
        Names.AddRange(header.Names.NameEntries.Select(Function(x, i) New NameRow(i, x, package.Profile, False)))
        ObjectImports.AddRange(package.ObjectImports.Select(Function(x, i) New ImportRow(i, x, package.Profile, False)))
        ObjectExports.AddRange(package.ObjectExports.Select(Function(x, i) New ExportRow(i, package, x, False)))
        _totals = {Names.Sum(Function(x) x.EntrySize), ObjectImports.Sum(Function(x) x.EntrySize), ObjectExports.Sum(Function(x) x.EntrySize)}
    End Sub

    ''' <summary>TableViewModelBase.SizeDiff: the rows' sizes now minus at load (table 0 names, 1 imports, 2 exports).</summary>
    Public Function SizeDiff(rows As IEnumerable(Of EditorRow), table As Integer) As Integer
        Return CInt(rows.Sum(Function(x) x.EntrySize) - _totals(table))
    End Function

#Region "Names (NamesViewModel)"
    ''' <summary>ReplaceAllCommand over the rows the search filter shows (value contains the filter, any case).</summary>
    Public Sub ReplaceAll(searchFilter As String, replaceString As String)
        For Each row In Names.Where(Function(x) x.Value.ToLower().Contains(searchFilter.ToLower())).ToArray()
            row.Value = row.Value.Replace(searchFilter, replaceString, True, CultureInfo.InvariantCulture)
        Next
    End Sub

    ''' <summary>AddCommand with the CreateName dialog's value: CreateEntry (template = last row's entry), AddEntry.</summary>
    Public Function AddName(value As String, isUnicode As Boolean) As NameRow
        AddNameEntry(FNameEntry.Create(Package.Profile, value, isUnicode, Names.LastOrDefault()?.Entry))
        Return Names.Last()
    End Function

    Private Sub AddNameEntry(entry As FNameEntry)
        Names.Add(New NameRow(Names.Count, entry, Package.Profile, True) With {.IsDirty = True})
        DirectCast(Package, IPackageHeaderAdapter).Names.AddNameEntry(entry)
    End Sub

    ''' <summary>INameManager.CreateName.</summary>
    Public Function CreateName(name As String) As Integer
        Dim header = DirectCast(Package, IPackageHeaderAdapter)
        AddNameEntry(FNameEntry.Create(header.Profile, name, False, header.Names.NameEntries.Last))
        Return header.Names.NameEntries.Count - 1
    End Function

    ''' <summary>INameManager.GetOrCreateName for names without a number suffix: an exact match, else a new name.</summary>
    Public Function GetOrCreateName(value As String) As UNameIndex
        Dim found = Names.FirstOrDefault(Function(x) x.Value = value)
        Return New UNameIndex With {.NameIndex = If(found Is Nothing, CreateName(value), found.Index)}
    End Function
#End Region

#Region "Imports (ObjectImportsViewModel, CreateObjectImportViewModel)"
    ''' <summary>EditCommand after the dialog's OK: the texts become names (GetOrCreateName), then IObjectImportAdapter.Update.</summary>
    Public Sub EditImport(row As ImportRow, packageName As String, typeName As String, name As String, ownerRef As Integer)
        Dim packageNameIndex = GetOrCreateName(packageName), typeNameIndex = GetOrCreateName(typeName), objectNameIndex = GetOrCreateName(name)
        row.Adapter.Update(packageNameIndex, typeNameIndex, objectNameIndex, UObjectReference.Create(ownerRef))
        row.IsDirty = True
    End Sub

    ''' <summary>AddCommand after the dialog's OK: FObjectImport.Create, CreateObjectImportEntry, AddEntry.</summary>
    Public Function AddImport(packageName As String, typeName As String, name As String, ownerRef As Integer) As ImportRow
        Dim packageNameIndex = GetOrCreateName(packageName), typeNameIndex = GetOrCreateName(typeName), objectNameIndex = GetOrCreateName(name)
        Dim value = FObjectImport.Create(Package.Profile, packageNameIndex, typeNameIndex, objectNameIndex, UObjectReference.Create(ownerRef), Nothing)
        AddImportEntry(Package.CreateObjectImportEntry(value))
        Return ObjectImports.Last()
    End Function

    Private Sub AddImportEntry(entry As IObjectImportAdapter)
        ObjectImports.Add(New ImportRow(ObjectImports.Count, entry, Package.Profile, True) With {.IsDirty = True})
        Package.AddObjectImportEntry(entry)
    End Sub
#End Region

#Region "Objects (ObjectCollection, Objects.MainViewModel)"
    ''' <summary>Selecting an object in the Objects tab: ObjectSummaryViewModel.CreateDetail.</summary>
    Public Function Open(objectName As String) As ObjectDetail
        If Objects Is Nothing Then Objects = New List(Of ObjectDetail)
        Dim export = Package.ObjectExports.First(Function(x) x.ObjectName.ToString() = objectName)
        Dim detail = Objects.FirstOrDefault(Function(x) ReferenceEquals(x.Adapter.ExportObject, export))
        If detail Is Nothing Then
            detail = New ObjectDetail(Me, Package.GetObject(export))
            Objects.Add(detail)
        End If
        Return detail
    End Function

    Public Function ExportRowOf(export As IObjectExportAdapter) As ExportRow
        Return ObjectExports.First(Function(x) ReferenceEquals(x.Adapter, export))
    End Function
#End Region

#Region "Save a copy, game patch"
    ''' <summary>SaveCommand: dirty tables (SizeDiff, then Save), the objects, UpdateTables, Write to name_copy.ext.</summary>
    Public Function SaveCopy() As FileInfo
        Dim file = Package.FileInfo
        Dim copyFile As New FileInfo(Path.Combine(file.DirectoryName, $"{Path.GetFileNameWithoutExtension(file.FullName)}_copy{file.Extension}"))
        Dim tableSizeDiff As New Dictionary(Of DataBlockKeys, Integer)()
        If Names.Any(Function(x) x.IsDirty) Then
            tableSizeDiff.Add(DataBlockKeys.NameArray, SizeDiff(Names, 0))
            Names.ForEach(Sub(x) x.Save())
        End If
        If ObjectImports.Any(Function(x) x.IsDirty) Then
            tableSizeDiff.Add(DataBlockKeys.ImportArray, SizeDiff(ObjectImports, 1))
            ObjectImports.ForEach(Sub(x) x.Save())
        End If
        If ObjectExports.Any(Function(x) x.IsDirty) Then
            tableSizeDiff.Add(DataBlockKeys.ExportArray, SizeDiff(ObjectExports, 2))
            ObjectExports.ForEach(Sub(x) x.Save())
        End If
        If Objects IsNot Nothing Then
            Dim updatedObjects As New List(Of ObjectUpdateResult)()
            For Each result In Objects.Where(Function(x) x.IsDirty).ToArray().Select(Function(x) x.Save()).ToArray()
                If result.IsNameUpdated Then result.Adapter.ExportObject.UpdateAndSaveName(Package)
                If result.IsObjectUpdated Then updatedObjects.Add(result)
            Next
            Package.Updater.UpdateObjects(updatedObjects)
        End If
        If tableSizeDiff.Any() Then Package.Updater.UpdateTables(tableSizeDiff)
        If copyFile.Exists Then copyFile.Delete()
        Package.Updater.Write(copyFile)
        Return New FileInfo(copyFile.FullName)
    End Function

    ''' <summary>ExportGamePatch: each table's GetPackagePatchEntry and the dirty objects' updates, written as a PackagePatch.</summary>
    Public Function ExportGamePatch(gamePatchDirectory As DirectoryInfo) As FileInfo
        Dim nameUpdate = New TableUpdate(Of FNameEntry)(Names.Where(Function(x) Not x.IsNew).Count(), Names.Where(Function(x) x.IsDirty).Select(Function(x) x.GetEntryUpdate()).ToArray())
        Dim importUpdate = New TableUpdate(Of FObjectImport)(ObjectImports.Where(Function(x) Not x.IsNew).Count(), ObjectImports.Where(Function(x) x.IsDirty).Select(Function(x) x.GetEntryUpdate()).ToArray())
        Dim exportUpdate = New TableUpdate(Of FObjectExport)(ObjectExports.Where(Function(x) Not x.IsNew).Count(), ObjectExports.Where(Function(x) x.IsDirty).Select(Function(x) x.GetEntryUpdate()).ToArray())
        Dim objectUpdates As IEnumerable(Of ObjectUpdate) = If(Objects Is Nothing, Array.Empty(Of ObjectUpdate)(), Objects.Where(Function(x) x.IsDirty).Select(Function(x) x.GetPackagePatchEntry()).ToArray())
        Dim exportFileName = Path.Combine(gamePatchDirectory.FullName, Package.PackagePatchFileName)
        Call New PackagePatch(exportFileName, nameUpdate, importUpdate, exportUpdate, objectUpdates).Write(Package.Profile)
        Return New FileInfo(exportFileName)
    End Function

    ''' <summary>LoadPatchCommand on a fresh editor: PackagePatch.Read, each table's LoadGamePatch, the objects' LoadGamePatch.</summary>
    Public Sub LoadPatch(exportFile As FileInfo)
        Dim patch As New PackagePatch(exportFile.FullName)
        patch.Read(Package.Profile)
        If patch.ObjectUpdates.Any() AndAlso Objects Is Nothing Then Objects = New List(Of ObjectDetail)
        For Each item In patch.Names.Entries.OrderBy(Function(x) x.Index).ToArray()
            If item.IsNew Then CreateName(item.Value.Value) Else Names(item.Index).Value = item.Value.Value
        Next
        For Each item In patch.ObjectImports.Entries.OrderBy(Function(x) x.Index).ToArray()
            If Not item.IsNew Then Throw New InvalidOperationException("LoadGamePatch: Object import udpate is not supported")
            AddImportEntry(Package.CreateObjectImportEntry(item.Value))
        Next
        For Each item In patch.ObjectExports.Entries.OrderBy(Function(x) x.Index).ToArray()
            If item.IsNew Then Throw New NotSupportedException("new exports are not mirrored")
            ExportRowOf(Package.ObjectExports(item.Index)).Rename(item.Value.ObjectName)
        Next
        ' ObjectCollection.LoadGamePatch: existing objects only (no job adds exports).
        Dim remapper As New NullReferenceRemapper()
        For Each update In patch.ObjectUpdates.OrderBy(Function(x) x.ObjectExportIndex).ToArray()
            If update.ObjectExportIndex > patch.ObjectExports.OriginalTableCount - 1 Then Throw New NotSupportedException("new objects are not mirrored")
            Open(Package.ObjectExports(update.ObjectExportIndex).ObjectName.ToString()).LoadGamePatch(update, remapper)
        Next
    End Sub
#End Region
End Class

''' <summary>TableItemViewModelBase: a row with its position, IsNew, IsDirty and size.</summary>
Public MustInherit Class EditorRow
    Public Property Index As Integer
    Public Property IsNew As Boolean
    Public Property IsDirty As Boolean
    Public MustOverride ReadOnly Property EntrySize As Integer
    Public MustOverride Sub Save()
End Class

''' <summary>NamesViewModel's NameViewModel.</summary>
Public Class NameRow
    Inherits EditorRow
    Public ReadOnly Property Entry As FNameEntry
    Private ReadOnly _isUnicode As Boolean
    Private ReadOnly _baseEntrySize As Integer
    Private _value As String

    Public Sub New(index As Integer, entry As FNameEntry, profile As UPK.Utils.PackageProfiles.IPackageProfile, isNew As Boolean)
        Me.Index = index
        Me.IsNew = isNew
        Me.Entry = entry
        _value = entry.Name.Value
        _isUnicode = entry.Name.Format = FStringFormat.Unicode
        _baseEntrySize = CInt(entry.GetCalculatedLocalDataSize(profile)) - DataSize
    End Sub

    Public Property Value As String
        Get
            Return _value
        End Get
        Set(value As String)
            If value <> _value Then
                _value = value
                IsDirty = True
            End If
        End Set
    End Property

    Private ReadOnly Property DataSize As Integer
        Get
            Return If(_isUnicode, _value.Length * 2, _value.Length)
        End Get
    End Property

    Public Overrides ReadOnly Property EntrySize As Integer
        Get
            Return _baseEntrySize + DataSize
        End Get
    End Property

    Public Function GetEntryUpdate() As TableEntryUpdate(Of FNameEntry)
        Entry.Update(_value)
        Return New TableEntryUpdate(Of FNameEntry)(Index, Entry, IsNew)
    End Function

    Public Overrides Sub Save()
        If IsDirty Then
            Entry.Update(_value)
            IsDirty = False
        End If
    End Sub
End Class

''' <summary>ObjectImportsViewModel's ObjectImportViewModel.</summary>
Public Class ImportRow
    Inherits EditorRow
    Public ReadOnly Property Adapter As IObjectImportAdapter
    Private ReadOnly _entrySize As Integer

    Public Sub New(index As Integer, adapter As IObjectImportAdapter, profile As UPK.Utils.PackageProfiles.IPackageProfile, isNew As Boolean)
        Me.Index = index
        Me.IsNew = isNew
        Me.Adapter = adapter
        _entrySize = CInt(adapter.Value.GetCalculatedLocalDataSize(profile))
    End Sub

    Public Overrides ReadOnly Property EntrySize As Integer
        Get
            Return _entrySize
        End Get
    End Property

    Public Function GetEntryUpdate() As TableEntryUpdate(Of FObjectImport)
        Return New TableEntryUpdate(Of FObjectImport)(Index, Adapter.Value, IsNew)
    End Function

    Public Overrides Sub Save()
        IsDirty = False
    End Sub
End Class

''' <summary>ObjectExportsViewModel's ObjectExportViewModel; renamed, deleted and restored through IObjectExportManager.</summary>
Public Class ExportRow
    Inherits EditorRow
    Public ReadOnly Property Adapter As IObjectExportAdapter
    Public Property MarkedAsDeleted As Boolean
    Private ReadOnly _package As IPackageAdapter
    Private ReadOnly _entrySize As Integer

    Public Sub New(index As Integer, package As IPackageAdapter, adapter As IObjectExportAdapter, isNew As Boolean)
        Me.Index = index
        Me.IsNew = isNew
        Me.Adapter = adapter
        _package = package
        _entrySize = CInt(adapter.Value.GetCalculatedLocalDataSize(package.Profile))
    End Sub

    Public Overrides ReadOnly Property EntrySize As Integer
        Get
            Return _entrySize
        End Get
    End Property

    Public Function GetEntryUpdate() As TableEntryUpdate(Of FObjectExport)
        Return New TableEntryUpdate(Of FObjectExport)(Index, Adapter.Value, IsNew)
    End Function

    Public Sub Rename(nameIndex As UNameIndex)
        Adapter.Rename(nameIndex)
        IsDirty = True
    End Sub

    Public Sub Delete()
        MarkedAsDeleted = True
        IsDirty = True
    End Sub

    Public Sub Restore()
        MarkedAsDeleted = False
        IsDirty = False
    End Sub

    Public Overrides Sub Save()
        If MarkedAsDeleted Then Adapter.Delete(_package)
        IsDirty = False
    End Sub
End Class

''' <summary>
''' Objects.MainViewModel for one object: its properties tab (value editors whose OnSave runs at save, with the
''' panel's SizeDiff), Rename/Delete/Restore through the exports table, Save, GetPackagePatchEntry, LoadGamePatch.
''' </summary>
Public Class ObjectDetail
    Public ReadOnly Property Adapter As IObjectAdapter
    Public ReadOnly Property MarkedAsDeleted As Boolean
    Private ReadOnly _editor As PackageEditor
    Private ReadOnly _pendingEdits As New List(Of Action)
    Private _propertySizeDiff As Integer
    Private _isObjectUpdated, _isNameUpdated As Boolean

    Public Sub New(editor As PackageEditor, adapter As IObjectAdapter)
        _editor = editor
        Me.Adapter = adapter
    End Sub

    Public ReadOnly Property IsDirty As Boolean
        Get
            Return _isObjectUpdated OrElse _isNameUpdated OrElse MarkedAsDeleted OrElse _pendingEdits.Any()
        End Get
    End Property

    Public Function [Property](Of T As Properties.FObjectPropertyAdapterBase)(name As String) As T
        Return Adapter.ObjectProperties.OfType(Of T)().First(Function(x) x.Name = name)
    End Function

    ''' <summary>A value editor made dirty: its OnSave (the adapter's Update* call) runs when the object is saved.</summary>
    Public Sub Edit(onSave As Action, Optional sizeDiff As Integer = 0)
        _pendingEdits.Add(onSave)
        _propertySizeDiff += sizeDiff
    End Sub

    ''' <summary>RenameCommand with a name picked in SelectNames: the exports table renames the entry.</summary>
    Public Sub Rename(nameIndex As Integer, Optional suffix As Integer = 0)
        _editor.ExportRowOf(Adapter.ExportObject).Rename(New UNameIndex With {.NameIndex = nameIndex, .Suffix = suffix})
        _isNameUpdated = True
    End Sub

    Public Sub Delete()
        _editor.ExportRowOf(Adapter.ExportObject).Delete()
        _MarkedAsDeleted = True
    End Sub

    Public Sub Restore()
        _editor.ExportRowOf(Adapter.ExportObject).Restore()
        _MarkedAsDeleted = False
    End Sub

    ''' <summary>SetIsDirty: the object's data was replaced (an FBX or a binary data import).</summary>
    Public Sub SetIsDirty()
        _isObjectUpdated = True
    End Sub

    Private Sub ApplyEdits()
        If _pendingEdits.Any() Then _isObjectUpdated = True
        _pendingEdits.ForEach(Sub(x) x())
        _pendingEdits.Clear()
    End Sub

    Public Function Save() As ObjectUpdateResult
        Dim propertySizeIncrement = _propertySizeDiff
        ApplyEdits()
        Dim originalSize = CInt(Adapter.ExportObject.SerializedData.Size)
        If MarkedAsDeleted Then Return New ObjectUpdateResult(Adapter, False, True, True, 0, originalSize, 0)
        If _isObjectUpdated Then
            Adapter.LoadAllData()
            Adapter.MarkedAsUpdated = True
        End If
        Return New ObjectUpdateResult(Adapter, _isNameUpdated, _isObjectUpdated, False, propertySizeIncrement, originalSize, CInt(Adapter.GetCalculatedLocalDataSize(_editor.Package.Profile)))
    End Function

    Public Function GetPackagePatchEntry() As ObjectUpdate
        ApplyEdits()
        Return Adapter.GetPackagePatchEntry()
    End Function

    Public Sub LoadGamePatch(update As ObjectUpdate, refRemapper As IReferenceRemapper)
        Dim errors = Adapter.LoadObjectUpdate(update, _editor.Package.Names.NameProvider, refRemapper).Where(Function(x) x.Key = "Error").Select(Function(x) x.Value).ToArray()
        If errors.Any() Then Throw New InvalidOperationException($"{Adapter.ExportObject.ObjectName}: {String.Join(Environment.NewLine, errors)}")
        _isObjectUpdated = True
        _propertySizeDiff = 0
    End Sub
End Class
