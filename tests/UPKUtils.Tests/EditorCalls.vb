Imports EVBENIA.Presentation.Dialogs
Imports UPK.Explorer.Packages
Imports PropertiesViewModel = UPK.Explorer.Packages.Objects.Properties.MainViewModel
Imports UPK.Explorer.Packages.Objects.Meshes
Imports UPK.Explorer.Packages.Objects.Properties
Imports UPK.Utils
Imports UPK.Utils.Adapters
Imports UPK.Utils.Adapters.Objects
Imports UPK.Utils.Adapters.Objects.Meshes
Imports UPK.Utils.Adapters.Updaters.Results
Imports UPK.Utils.BinaryExports
Imports UPK.Utils.Core
Imports UPK.Utils.ExternalStorages
Imports UPK.Utils.FBX
Imports UPK.Utils.FBX.Objects
Imports UPK.Utils.GameProfiles
Imports UPK.Utils.GamePatches
Imports UPK.Utils.Meshes
Imports UPK.Utils.Packages

''' <summary>
''' 002's Packages/MainViewModel, whose WPF base keeps it from loading here, in its calls: it opens 002's own
''' tables (NamesViewModel, ObjectImportsViewModel, ObjectExportsViewModel) as its tabs do, is their
''' IPackageDialogService, and saves a copy, exports and loads a game patch as its commands do. The dialogs it
''' shows are answered by the test, in order, through Answers.
''' </summary>
Public Class PackageEditor
    Inherits DialogDisplayerViewModelBase
    Implements IPackageDialogService

    Public ReadOnly Property Package As IPackageAdapter
    Public ReadOnly Property GameComponent As IGameComponent
    Public ReadOnly Property Resolver As IExternalStorageResolver
    Public ReadOnly Property TextureProvider As UPK.Explorer.Utils.ITextureRepositoryProvider
    ''' <summary>The user's answers to the dialogs shown, in order: each fills its dialog in and closes it.</summary>
    Public ReadOnly Property Answers As New Queue(Of Action(Of DialogViewModelBase))
    ''' <summary>The details opened in the Objects tab; Nothing until the tab exists (ObjectCollection).</summary>
    Public Property Objects As List(Of ObjectDetail)
    Private _names As NamesViewModel
    Private _objectImports As ObjectImportsViewModel
    Private _objectExports As ObjectExportsViewModel
    Private _objectCollection As UPK.Explorer.Packages.ObjectCollection.MainViewModel

    Public Sub New(package As IPackageAdapter, gameComponent As IGameComponent, externalStorageResolver As IExternalStorageResolver, repoProvider As UPK.Explorer.Utils.ITextureRepositoryProvider)
        MyBase.New(False)
        Me.Package = package
        Me.GameComponent = gameComponent
        Resolver = externalStorageResolver
        TextureProvider = repoProvider
    End Sub

    ''' <summary>The answer to the next dialog: the user fills it in and confirms it (its OK button).</summary>
    Public Sub Confirm(Of T As CancellableDialogViewModelBase)(fill As Action(Of T))
        ' The queued answer casts the shown dialog to T, so it throws InvalidCastException when
        ' the dialogs come in a different order than the answers. After filling the dialog in, it
        ' presses the dialog's OpenCommand through ExplorerCalls.Click, which asserts that the
        ' button is enabled.
        Answers.Enqueue(Sub(dialog)
                            fill(DirectCast(dialog, T))
                            ExplorerCalls.Click(DirectCast(dialog, T).OpenCommand)
                        End Sub)
    End Sub

    ''' <summary>The answer to the next SelectObjectReferences dialog: the export of that name.</summary>
    Public Sub PickExport(objectName As String)
        Confirm(Of UPK.Explorer.Packages.Dialogs.SelectObjectReferences.MainViewModel)(
            Sub(picker)
                ' IsExport is set before Content is read, and Content is then cast to the export
                ' list, so the cast throws if Content holds any other list.
                picker.IsExport = True
                Dim exportList = DirectCast(picker.Content, UPK.Explorer.Packages.Dialogs.SelectObjectReferences.SelectObjectExportViewModel)
                ' First throws InvalidOperationException when no export has that name. When
                ' several exports share the name, the first one in the list is picked.
                exportList.SelectedItem = exportList.Items.First(Function(x) x.Name = objectName)
            End Sub)
    End Sub

    ''' <summary>The answer to the next SelectNames dialog: that name and number.</summary>
    Public Sub PickName(name As String, Optional suffix As Integer = 0)
        Confirm(Of UPK.Explorer.Packages.Dialogs.SelectNames.MainViewModel)(
            Sub(dialog)
                ' The match is on the name's text only. The number the user picks goes into
                ' Suffix, so PickName("Mesh", 2) selects the entry "Mesh" with suffix 2.
                dialog.SelectedItem = dialog.Items.First(Function(x) x.Value = name)
                dialog.Suffix = suffix
            End Sub)
    End Sub

    ''' <summary>
    ''' The base display runs first and its task is returned unchanged. In between, the next queued
    ''' answer acts on the same dialog, so each dialog shown uses exactly one answer. Showing a
    ''' dialog with an empty Answers queue makes Dequeue throw InvalidOperationException.
    ''' </summary>
    Public Overrides Function ShowDialogAsync(vm As DialogViewModelBase) As Task(Of Boolean)
        Dim shown = MyBase.ShowDialogAsync(vm)
        Answers.Dequeue()(vm)
        Return shown
    End Function

#Region "Tabs (CreateNamesViewModel, CreateObjectImportsViewModel, CreateObjectExportsViewModel)"
    Public ReadOnly Property Names As NamesViewModel
        Get
            ' Each tab is built and initialized only on its first read, and the same instance is
            ' returned after that. SaveCopy and ExportGamePatch check the backing fields, so they
            ' skip any tab that was never read.
            If _names Is Nothing Then
                _names = New NamesViewModel(Package, Me)
                _names.Initialize()
            End If
            Return _names
        End Get
    End Property

    Public ReadOnly Property ObjectImports As ObjectImportsViewModel
        Get
            If _objectImports Is Nothing Then
                _objectImports = New ObjectImportsViewModel(Package, Me)
                _objectImports.Initialize()
            End If
            Return _objectImports
        End Get
    End Property

    Public ReadOnly Property ObjectExports As ObjectExportsViewModel
        Get
            If _objectExports Is Nothing Then
                ' Unlike the other two tables, the exports table is built without Me, so it gets
                ' no dialog service.
                _objectExports = New ObjectExportsViewModel(Package)
                _objectExports.Initialize()
            End If
            Return _objectExports
        End Get
    End Property

    ''' <summary>The Objects tab (CreateObjectsViewModel, then its Initialize).</summary>
    Public ReadOnly Property ObjectCollection As UPK.Explorer.Packages.ObjectCollection.MainViewModel
        Get
            If _objectCollection Is Nothing Then
                ' ObjectManager returns this field, so it stays Nothing for the dialogs until this
                ' property has been read once.
                _objectCollection = New UPK.Explorer.Packages.ObjectCollection.MainViewModel(Package, Me, GameComponent, Resolver, True)
                _objectCollection.Initialize()
            End If
            Return _objectCollection
        End Get
    End Property

    ''' <summary>Selecting an object in the Objects tab: ObjectSummaryViewModel.CreateDetail.</summary>
    Public Function Open(objectName As String) As ObjectDetail
        ' Objects is created here on demand, so Objects stays Nothing until some object is opened
        ' or a patch with object updates is loaded.
        If Objects Is Nothing Then Objects = New List(Of ObjectDetail)
        ' First throws when no export has this name. With duplicate names, the first export in the
        ' table is used.
        Dim export = Package.ObjectExports.First(Function(x) x.ObjectName.ToString() = objectName)
        ' The match compares export references, not names, so opening the same object twice
        ' returns the same ObjectDetail with its unsaved edits kept.
        Dim detail = Objects.FirstOrDefault(Function(x) ReferenceEquals(x.Adapter.ExportObject, export))
        If detail Is Nothing Then
            detail = New ObjectDetail(Me, Package.GetObject(export))
            Objects.Add(detail)
        End If
        Return detail
    End Function
#End Region

#Region "IPackageDialogService"
    Public ReadOnly Property NameManager As INameManager Implements IPackageDialogService.NameManager
        Get
            ' Reading this creates and initializes the names tab if it does not exist yet, unlike
            ' ObjectManager below.
            Return Names
        End Get
    End Property

    Public ReadOnly Property ObjectExportManager As IObjectExportManager Implements IPackageDialogService.ObjectExportManager
        Get
            Return ObjectExports
        End Get
    End Property

    Public ReadOnly Property ObjectManager As IObjectManager Implements IPackageDialogService.ObjectManager
        Get
            Return _objectCollection
        End Get
    End Property

    Public Function CreateNewNameViewModel() As UPK.Explorer.Packages.Dialogs.CreateNameViewModel Implements IPackageDialogService.CreateNewNameViewModel
        Return New UPK.Explorer.Packages.Dialogs.CreateNameViewModel()
    End Function

    Public Function CreateNewObjectImportViewModel() As UPK.Explorer.Packages.Dialogs.CreateObjectImportViewModel Implements IPackageDialogService.CreateNewObjectImportViewModel
        Return New UPK.Explorer.Packages.Dialogs.CreateObjectImportViewModel(Package, Me)
    End Function

    Public Function CreateEditObjectImportViewModel(value As IObjectImportAdapter) As UPK.Explorer.Packages.Dialogs.CreateObjectImportViewModel Implements IPackageDialogService.CreateEditObjectImportViewModel
        Return New UPK.Explorer.Packages.Dialogs.CreateObjectImportViewModel(Package, value, Me)
    End Function

    Public Function CreateSelectNameViewModel(nameIndex As Integer, suffix As Integer) As UPK.Explorer.Packages.Dialogs.SelectNames.MainViewModel Implements IPackageDialogService.CreateSelectNameViewModel
        ' The whole name table is offered, and the dialog starts on the given index and suffix.
        Return New UPK.Explorer.Packages.Dialogs.SelectNames.MainViewModel(Package.Names.Names, nameIndex, suffix, True, True)
    End Function

    Public Function CreateSelectObjectReferenceViewModel(reference As Integer, Optional classNameFilter As String = Nothing) As UPK.Explorer.Packages.Dialogs.SelectObjectReferences.MainViewModel Implements IPackageDialogService.CreateSelectObjectReferenceViewModel
        Return New UPK.Explorer.Packages.Dialogs.SelectObjectReferences.MainViewModel(Package, reference, classNameFilter)
    End Function

    Public Function CreateImportObjectsDialog(sourceObjectName As String, targetPath As String, targetName As String, canRename As Boolean, parentPackageName As String, names As IEnumerable(Of NameEntryExport), objectReferences As IEnumerable(Of ObjectReferenceEntryExport)) As UPK.Explorer.Packages.Dialogs.ImportObjects.MainViewModel Implements IPackageDialogService.CreateImportObjectsDialog
        Return New UPK.Explorer.Packages.Dialogs.ImportObjects.MainViewModel(Package, sourceObjectName, targetPath, targetName, canRename, parentPackageName, names, objectReferences, Me)
    End Function
#End Region

#Region "Save a copy, game patch"
    ''' <summary>SaveCommandExecuteAsync: the dirty tables (SizeDiff, then Save), the objects, UpdateTables, Write to name_copy.ext.</summary>
    Public Function SaveCopy() As FileInfo
        Dim file = Package.FileInfo
        ' The copy sits next to the package with "_copy" before the extension, so "C:\p\Town.upk"
        ' becomes "C:\p\Town_copy.upk".
        Dim copyFile As New FileInfo(Path.Combine(file.DirectoryName, $"{Path.GetFileNameWithoutExtension(file.FullName)}_copy{file.Extension}"))
        Dim tableSizeDiff As New Dictionary(Of DataBlockKeys, Integer)()
        ' Only a table whose tab exists and is dirty contributes. Its SizeDiff is taken before its
        ' Save, and each table gets at most one key in the dictionary.
        If _names IsNot Nothing AndAlso _names.IsDirty Then
            tableSizeDiff.Add(DataBlockKeys.NameArray, _names.SizeDiff)
            _names.Save()
        End If
        If _objectImports IsNot Nothing AndAlso _objectImports.IsDirty Then
            tableSizeDiff.Add(DataBlockKeys.ImportArray, _objectImports.SizeDiff)
            _objectImports.Save()
        End If
        If _objectExports IsNot Nothing AndAlso _objectExports.IsDirty Then
            tableSizeDiff.Add(DataBlockKeys.ExportArray, _objectExports.SizeDiff)
            _objectExports.Save()
        End If
        If Objects IsNot Nothing Then
            Dim updatedObjects As New List(Of ObjectUpdateResult)()
            ' The inner ToArray runs Save on every dirty object before the loop body touches any
            ' name or sends any update. The outer ToArray fixes that list before the loop starts.
            For Each result In Objects.Where(Function(x) x.IsDirty).ToArray().Select(Function(x) x.Save()).ToArray()
                ' A rename is written through the export entry itself. A data change is instead
                ' collected for one UpdateObjects call, which runs even with an empty list once
                ' any object has been opened.
                If result.IsNameUpdated Then result.Adapter.ExportObject.UpdateAndSaveName(Package)
                If result.IsObjectUpdated Then updatedObjects.Add(result)
            Next
            Package.Updater.UpdateObjects(updatedObjects)
        End If
        ' UpdateTables is skipped when no table changed, so an untouched package is written with
        ' its original tables.
        If tableSizeDiff.Any() Then Package.Updater.UpdateTables(tableSizeDiff)
        ' An earlier copy is deleted before writing, so each run starts from a fresh file.
        If copyFile.Exists Then copyFile.Delete()
        Package.Updater.Write(copyFile)
        ' A new FileInfo is returned rather than copyFile, because FileInfo caches its state and
        ' copyFile was read before the write.
        Return New FileInfo(copyFile.FullName)
    End Function

    ''' <summary>ExportGamePatch: each opened table's GetPackagePatchEntry and the dirty objects' updates, written as a PackagePatch.</summary>
    Public Function ExportGamePatch(gamePatchDirectory As DirectoryInfo) As FileInfo
        ' An unopened table is sent as its current entry count with no entry changes, which
        ' records it as unchanged. For example, 350 names give TableUpdate(350, {}).
        Dim nameUpdate = If(_names Is Nothing, New TableUpdate(Of FNameEntry)(Package.Names.Names.Count(), Array.Empty(Of TableEntryUpdate(Of FNameEntry))()), _names.GetPackagePatchEntry())
        Dim importUpdate = If(_objectImports Is Nothing, New TableUpdate(Of FObjectImport)(Package.ObjectImports.Count(), Array.Empty(Of TableEntryUpdate(Of FObjectImport))()), _objectImports.GetPackagePatchEntry())
        Dim exportUpdate = If(_objectExports Is Nothing, New TableUpdate(Of FObjectExport)(Package.ObjectExports.Count(), Array.Empty(Of TableEntryUpdate(Of FObjectExport))()), _objectExports.GetPackagePatchEntry())
        ' The patch file name comes from the package itself, and only the folder is chosen by the
        ' caller.
        Dim exportFileName = Path.Combine(gamePatchDirectory.FullName, Package.PackagePatchFileName)
        ' Only dirty objects are included, and each one's GetPackagePatchEntry first saves its
        ' Properties tab edits into the adapter.
        Dim objectUpdates As IEnumerable(Of ObjectUpdate) = If(Objects Is Nothing, Array.Empty(Of ObjectUpdate)(), Objects.Where(Function(x) x.IsDirty).Select(Function(x) x.GetPackagePatchEntry()).ToArray())
        ' The patch is serialized with the package's game profile, and LoadPatch reads it back
        ' with the same profile.
        Call New PackagePatch(exportFileName, nameUpdate, importUpdate, exportUpdate, objectUpdates).Write(Package.Profile)
        Return New FileInfo(exportFileName)
    End Function

    ''' <summary>LoadPatchCommandExecuteAsync on a fresh editor: PackagePatch.Read, each table's LoadGamePatch, the objects' LoadGamePatch.</summary>
    Public Sub LoadPatch(exportFile As FileInfo)
        Dim patch As New PackagePatch(exportFile.FullName)
        ' Reading needs the profile that the patch was written with, here the package's own
        ' profile.
        patch.Read(Package.Profile)
        ' Objects is made ready before the loop below opens details into it.
        If patch.ObjectUpdates.Any() AndAlso Objects Is Nothing Then Objects = New List(Of ObjectDetail)
        ' A table's tab is created only when the patch changes entries in it, so an untouched
        ' table keeps no tab open.
        If patch.Names.Entries.Any Then Names.LoadGamePatch(patch.Names)
        If patch.ObjectImports.Entries.Any Then ObjectImports.LoadGamePatch(patch.ObjectImports)
        If patch.ObjectExports.Entries.Any Then ObjectExports.LoadGamePatch(patch.ObjectExports)
        ' ObjectCollection.LoadGamePatch: existing objects only (no job adds exports).
        Dim remapper As New NullReferenceRemapper()
        ' Updates are applied in ascending export index, and the ToArray fixes the order before
        ' any object is opened.
        For Each update In patch.ObjectUpdates.OrderBy(Function(x) x.ObjectExportIndex).ToArray()
            ' Any index at or past the original export count means an added export. With
            ' OriginalTableCount 120, index 119 is applied and index 120 throws.
            If update.ObjectExportIndex > patch.ObjectExports.OriginalTableCount - 1 Then Throw New NotSupportedException("new objects are not mirrored")
            ' The export is found by its position, then opened by its name through Open, and one
            ' NullReferenceRemapper is shared by all updates.
            Open(Package.ObjectExports(update.ObjectExportIndex).ObjectName.ToString()).LoadGamePatch(update, remapper)
        Next
    End Sub
#End Region
End Class

''' <summary>
''' 002's Packages/Objects/MainViewModel for one object (its tabs take WPF brushes, so it cannot load here), in
''' its calls: the Properties tab is 002's Properties.MainViewModel; Rename, Delete and Restore go through the
''' exports table; Save, GetPackagePatchEntry and LoadGamePatch as there.
''' </summary>
Public Class ObjectDetail
    Implements IMeshManager
    Public ReadOnly Property Adapter As IObjectAdapter
    ''' <summary>
    ''' Only Delete and Restore change this, by writing the backing field _MarkedAsDeleted, since VB
    ''' gives a ReadOnly auto-property a writable backing field inside the class.
    ''' </summary>
    Public ReadOnly Property MarkedAsDeleted As Boolean
    Private ReadOnly _editor As PackageEditor
    Private _properties As PropertiesViewModel
    ''' <summary>
    ''' This holds the size changes of Properties tabs that ReloadProperties discarded, so Save can
    ''' still count them. LoadGamePatch sets it back to zero.
    ''' </summary>
    Private _propertySizeDiff As Integer
    ''' <summary>
    ''' These flags stay set after Save; only a new ObjectDetail starts clean.
    ''' </summary>
    Private _isObjectUpdated, _isNameUpdated As Boolean

    Public Sub New(editor As PackageEditor, adapter As IObjectAdapter)
        _editor = editor
        Me.Adapter = adapter
    End Sub

    ''' <summary>The Properties tab (CreatePropertiesViewModel), made when first shown.</summary>
    Public ReadOnly Property Properties As PropertiesViewModel
        Get
            ' The tab is rebuilt from the adapter whenever the field has been set to Nothing, as
            ' after a binary import or a loaded patch.
            If _properties Is Nothing Then _properties = New PropertiesViewModel(Adapter, _editor)
            Return _properties
        End Get
    End Property

    ''' <summary>The value editor of a property of the Properties tab.</summary>
    Public Function Editor(Of T)(name As String) As T
        ' This returns the Content of the first editable property with that tag name. First throws
        ' when there is none, and DirectCast throws when Content is not a T.
        Return DirectCast(CObj(Properties.Properties.OfType(Of EditablePropertyViewModel)().First(Function(x) x.TagName = name).Content), T)
    End Function

    Public ReadOnly Property IsDirty As Boolean
        Get
            ' The object counts as dirty when any of these holds: data replaced, renamed, marked
            ' deleted, or edits pending in an existing Properties tab.
            Return _isObjectUpdated OrElse _isNameUpdated OrElse MarkedAsDeleted OrElse (_properties IsNot Nothing AndAlso _properties.IsDirty)
        End Get
    End Property

    ''' <summary>RenameCommandExecuteAsync: the name picked in SelectNames renames the export through the exports table.</summary>
    Public Async Function RenameAsync() As Task
        Dim nameIndex = Adapter.ExportObject.ObjectName.NameIndex
        ' The dialog opens on the export's current name index and suffix.
        Dim dialog = _editor.CreateSelectNameViewModel(nameIndex.NameIndex, nameIndex.Suffix)
        Await _editor.ShowDialogAsync(dialog)
        ' On cancel or with no name picked, the export is left as it was and the rename flag is
        ' not set.
        If dialog.IsCancelled OrElse dialog.SelectedItem Is Nothing Then Return
        ' The new name pairs the picked entry's Index with the suffix typed in the dialog.
        _editor.ObjectExportManager.RenameExport(Adapter.ExportObject, New UNameIndex() With {.NameIndex = dialog.SelectedItem.Index, .Suffix = dialog.Suffix})
        _isNameUpdated = True
    End Function

    Public Sub Delete()
        _editor.ObjectExportManager.DeleteExport(Adapter.ExportObject)
        _MarkedAsDeleted = True
    End Sub

    Public Sub Restore()
        _editor.ObjectExportManager.RestoreExport(Adapter.ExportObject)
        _MarkedAsDeleted = False
    End Sub

    ''' <summary>IMeshManager.SetIsDirty, and the end of a binary data import: the object's data was replaced.</summary>
    Public Sub SetIsDirty() Implements IMeshManager.SetIsDirty
        _isObjectUpdated = True
    End Sub

    ''' <summary>ExportBinaryDataCommandExecuteAsync: the object's data to the workspace's ObjectBinaryData folder; the message shown.</summary>
    Public Function ExportBinaryData() As String
        ' The file goes in the workspace folder for this game component, named from the object's
        ' id with the binary export extension.
        Dim filePath = Path.Combine(UPK.Explorer.Utils.Workspace.GetExportBinaryDataFolderPath(_editor.GameComponent), Adapter.ObjectId.GetFileName(UPK.Utils.UConstants.BinaryExportExtension))
        Adapter.GetBinaryDataExport(filePath).Write()
        Return $"{Adapter.ExportObject.ObjectName} exported to {filePath}"
    End Function

    ''' <summary>
    ''' ImportBinaryDataCommandExecuteAsync with the file picked in its open dialog: ObjectImporter's three steps,
    ''' their dialogs answered through the editor; a cancelled or failed import reads the object back.
    ''' </summary>
    Public Async Function ImportBinaryDataAsync(fileName As String) As Task
        Dim isImported = False
        Dim file As New ObjectBinaryDataExport(fileName)
        file.Read()
        Dim sourceObjectName = Path.GetFileNameWithoutExtension(fileName)
        Dim name = Adapter.ExportObject.ObjectName.ToString()
        ' Stripping the trailing object name keeps the separator, so a GroupPath of
        ' "Town.Meshes.Door" with the name "Door" gives "Town.Meshes.".
        Dim targetPath = Adapter.ExportObject.GroupPath.Substring(0, Adapter.ExportObject.GroupPath.Length - name.Length)
        Dim importer As New UPK.Explorer.Packages.Objects.ObjectImporter()
        ' Each step returns Nothing or False when the user cancels or it fails, and that stops the
        ' chain before the later steps run.
        Dim loadResult = Await importer.LoadBinaryDataExport(Adapter, file, sourceObjectName, targetPath, name, False, _editor)
        If loadResult IsNot Nothing Then
            Dim remappings = Await importer.GetImportRemappings(Adapter, file, sourceObjectName, targetPath, loadResult.TargetObjectName, False, _editor)
            If remappings IsNot Nothing Then isImported = Await importer.FinalizeImport(Adapter, file, loadResult, remappings, sourceObjectName, _editor)
        End If
        If isImported Then
            _isObjectUpdated = True
        Else
            ' When the import did not finish, the adapter's data is cleared and read back from the
            ' package, which drops any partial changes.
            Adapter.ClearData()
            Adapter.LoadAllData()
        End If
        ' The tab is dropped either way, so the next read of Properties shows the data the adapter
        ' now holds.
        _properties = Nothing
    End Function

    Private Sub ApplyEdits()
        ' Pending property edits mark the object data as updated. Save runs whenever the tab
        ' exists, even when it is not dirty.
        If _properties IsNot Nothing AndAlso _properties.IsDirty Then _isObjectUpdated = True
        If _properties IsNot Nothing Then _properties.Save()
    End Sub

    Public Function Save() As ObjectUpdateResult
        ' The increment is read before ApplyEdits saves the tab. For example, 12 bytes from
        ' discarded tabs plus a SizeDiff of 8 gives 20.
        Dim propertySizeIncrement = _propertySizeDiff + If(_properties Is Nothing, 0, _properties.SizeDiff)
        ApplyEdits()
        ' CInt throws OverflowException when the serialized size exceeds Integer.MaxValue.
        Dim originalSize = CInt(Adapter.ExportObject.SerializedData.Size)
        ' A deleted object reports an update with no rename, a new size of 0 and an increment of
        ' 0, whatever edits it had.
        If MarkedAsDeleted Then Return New ObjectUpdateResult(Adapter, False, True, True, 0, originalSize, 0)
        If _isObjectUpdated Then
            ' Updated data is loaded in full before the new local data size is calculated with the
            ' package profile.
            Adapter.LoadAllData()
            Adapter.MarkedAsUpdated = True
        End If
        Return New ObjectUpdateResult(Adapter, _isNameUpdated, _isObjectUpdated, False, propertySizeIncrement, originalSize, CInt(Adapter.GetCalculatedLocalDataSize(_editor.Package.Profile)))
    End Function

    Public Function GetPackagePatchEntry() As ObjectUpdate
        ' Tab edits are written into the adapter first, so the patch entry includes them.
        ApplyEdits()
        Return Adapter.GetPackagePatchEntry()
    End Function

    ''' <summary>LoadGamePatch: the object takes the patch's data; the tabs are made again from it.</summary>
    Public Sub LoadGamePatch(update As ObjectUpdate, refRemapper As IReferenceRemapper)
        ' Of the messages LoadObjectUpdate returns, only those with the key "Error" count, and all
        ' other keys are ignored.
        Dim errors = Adapter.LoadObjectUpdate(update, _editor.Package.Names.NameProvider, refRemapper).Where(Function(x) x.Key = "Error").Select(Function(x) x.Value).ToArray()
        ' All errors go into one exception, each on its own line, after the object's name.
        If errors.Any() Then Throw New InvalidOperationException($"{Adapter.ExportObject.ObjectName}: {String.Join(Environment.NewLine, errors)}")
        _isObjectUpdated = True
        ' The loaded data becomes the starting point, so earlier tab changes and their size
        ' differences are thrown away.
        _properties = Nothing
        _propertySizeDiff = 0
    End Sub

#Region "IMeshManager: EditMeshMaterial, EditMeshSectionMaterial and ImportFBXAsync as there, its import through 002's ImportGeometryAsync"
    Public Event MeshSectionMaterialUpdated As EventHandler Implements IMeshManager.MeshSectionMaterialUpdated
    Public Event MeshMaterialUpdating As EventHandler(Of MaterialUpdatedEventArgs) Implements IMeshManager.MeshMaterialUpdating
    Public Event MeshMaterialUpdated As EventHandler Implements IMeshManager.MeshMaterialUpdated
    ''' <summary>The user's answer to ImportFBXAsync's open file dialog.</summary>
    Public Property ImportFileName As String

    Public Sub EditMeshMaterial(oldRef As Integer, newRef As Integer) Implements IMeshManager.EditMeshMaterial
        ' Listeners get the old and new references before any section changes.
        RaiseEvent MeshMaterialUpdating(Me, New MaterialUpdatedEventArgs(oldRef, newRef))
        ' Every section of every LOD that uses oldRef is moved to newRef. The cast throws
        ' InvalidCastException for an adapter that is not a mesh.
        For Each lod In DirectCast(Adapter, IMeshAdapter).GetLODs()
            For Each section In lod.GetMeshSections()
                ' Sections with no material reference are skipped.
                If section.MaterialReference IsNot Nothing AndAlso section.MaterialReference.Value.Index = oldRef Then section.UpdateMaterial(newRef)
            Next
        Next
        ' The object is marked as changed even when no section used oldRef.
        SetIsDirty()
        RaiseEvent MeshMaterialUpdated(Me, EventArgs.Empty)
    End Sub

    Public Async Function EditMeshSectionMaterial(section As IMeshSectionAdapter) As Task(Of Boolean) Implements IMeshManager.EditMeshSectionMaterial
        ' A section with no material opens the picker on reference 0.
        Dim oldRef = If(section.MaterialReference Is Nothing, 0, section.MaterialReference.Value.Index)
        ' The picker lists only objects of the material class.
        Dim dialog = _editor.CreateSelectObjectReferenceViewModel(oldRef, UConstants.Material)
        Await _editor.ShowDialogAsync(dialog)
        ' On cancel, the section, the dirty flag and the events are left unchanged.
        If dialog.IsCancelled Then Return False
        section.UpdateMaterial(dialog.Value)
        SetIsDirty()
        RaiseEvent MeshSectionMaterialUpdated(Me, EventArgs.Empty)
        Return True
    End Function

    ''' <summary>CanEdit (no busy state here).</summary>
    Public Function CanEditMeshSectionMaterial() As Boolean Implements IMeshManager.CanEditMeshSectionMaterial
        ' Deletion is the only condition checked.
        Return Not MarkedAsDeleted
    End Function

    Public Function CanImportFBX() As Boolean Implements IMeshManager.CanImportFBX
        Return Not MarkedAsDeleted
    End Function

    ''' <summary>From the file picked on (ImportFileName); the LODs tab it also reloads cannot load here.</summary>
    Public Async Function ImportFBXAsync(mesh As IMeshAdapter, lod As IMeshLODAdapter) As Task Implements IMeshManager.ImportFBXAsync
        ' ImportFileName must be set before the call, and it is read outside the Try.
        Dim fi As New FileInfo(ImportFileName)
        Dim errorMessage As String = Nothing
        Try
            ' A False result ends the import with no change and no message.
            If Not Await UPK.Explorer.Packages.Objects.MainViewModel.ImportGeometryAsync(fi, mesh, lod, _editor.Package, _editor) Then Return

            SetIsDirty()
            mesh.ResetUniqueMaterialReferences()
            ReloadProperties()
            RaiseEvent MeshSectionMaterialUpdated(Me, EventArgs.Empty)
        Catch ex As Exception
            ' Only the message is kept, because VB does not allow Await inside a Catch block, so
            ' the message box is shown after End Try.
            errorMessage = ex.Message
        End Try

        ' The error message box is a dialog too, so it uses the next answer in the editor's
        ' Answers queue.
        If errorMessage IsNot Nothing Then Await _editor.ShowDialogAsync(New Dialogs.MessageBoxViewModel("FBX import", errorMessage))
    End Function

    Private Sub ReloadProperties()
        ' Without a tab, nothing needs reloading.
        If _properties Is Nothing Then Return
        ' Edits are saved first and the tab's SizeDiff is added to _propertySizeDiff before
        ' Reload, so Save still counts them after the reload.
        ApplyEdits()
        _propertySizeDiff += _properties.SizeDiff
        _properties.Reload()
    End Sub
#End Region
End Class
