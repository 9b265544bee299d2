' Shows each object export of a package as a summary view model, groups child summaries under
' their parent by parent group index, and creates a detail view model for the selected summary.
' Initialize builds the summaries from the package's export list on first load, or resets the
' existing ones on a later load. It then hands each parent its children sorted by name, indexes
' the roots in name order and loads or refreshes the base collection. Adding, removing or loading
' a game patch changes the package first, then clears the loaded flag and reruns Initialize so
' grouping and indexes match the new export list. Each summary's PropertyChanged keeps the dirty
' count current and reapplies filters when expansion changes, and Save and GetPackagePatchEntry
' visit only dirty summaries.
Imports UPK.Explorer.Repositories
Imports UPK.Explorer.Services
Imports UPK.Explorer.Packages.Objects
Imports EVBENIA.Presentation
Imports UPK.Utils
Imports UPK.Utils.Adapters
Imports UPK.Utils.Adapters.Objects
Imports UPK.Utils.Adapters.Updaters.Results
Imports UPK.Utils.GameProfiles
Imports UPK.Utils.GamePatches
Imports UPK.Utils.BinaryExports
Imports UPK.Utils.ExternalStorages

Namespace Packages.ObjectCollection
    Public Class MainViewModel
        Inherits FilteredCollectionViewModelBase(Of ObjectSummaryViewModel, Objects.MainViewModel)
        Implements IObjectManager

#Region "Fields"
        Private ReadOnly _package As IPackageAdapter
        Private ReadOnly _dialogService As IPackageDialogService
        Private ReadOnly _gameComponent As IGameComponent
        Private ReadOnly _textureRepo As ITextureRepository
        Private ReadOnly _externalStorageResolver As IExternalStorageResolver
        ''' <summary>
        ''' Maps a parent group index to the summaries whose ParentGroupIndex equals it; Initialize
        ''' rebuilds it and is the only reader.
        ''' </summary>
        Private ReadOnly _groupDico As New Dictionary(Of Integer, List(Of ObjectSummaryViewModel))
        ''' <summary>
        ''' Passed unchanged to every summary view model created here.
        ''' </summary>
        Private ReadOnly _isSinglePackage As Boolean
#End Region

#Region "CST"
        Public Sub New(package As IPackageAdapter, dialogService As IPackageDialogService, gameComponent As IGameComponent, externalStorageResolver As IExternalStorageResolver, isSinglePackage As Boolean)
            If package Is Nothing Then Throw New ArgumentNullException(NameOf(package))
            If dialogService Is Nothing Then Throw New ArgumentNullException(NameOf(dialogService))
            If gameComponent Is Nothing Then Throw New ArgumentNullException(NameOf(gameComponent))
            If externalStorageResolver Is Nothing Then Throw New ArgumentNullException(NameOf(externalStorageResolver))
            _package = package
            _dialogService = dialogService
            _gameComponent = gameComponent
            _externalStorageResolver = externalStorageResolver
            _isSinglePackage = isSinglePackage
        End Sub
#End Region

#Region "Properties"
        Private _rootItems As IEnumerable(Of ObjectSummaryViewModel)
        ''' <summary>
        ''' While True, Initialize skips the rebuild and only calls the base; every add, remove or
        ''' patch load sets it False to force a full rebuild.
        ''' </summary>
        Private _isLoaded As Boolean
        Private _isDirty As Boolean
        Private _isDirtyCount As Integer
        Public ReadOnly Property IsBusy As Boolean
            Get
                Return Busyness.IsBusy
            End Get
        End Property
        Private _typeSearchFilter As String
        Public Property TypeSearchFilter As String
            Get
                Return _typeSearchFilter
            End Get
            Set
                ' An unchanged value returns early, so there is no notification and no refilter.
                If Value = _typeSearchFilter Then Return
                _typeSearchFilter = Value
                OnPropertyChanged()
                UpdateFilter()
            End Set
        End Property
        ''' <summary>
        ''' True only while OnObjectPropertyChanged refilters after an expansion change;
        ''' GetSubFilteredItems then moves a hidden selection to its first visible parent instead of
        ''' auto-expanding it.
        ''' </summary>
        Private _isExpanding As Boolean
        Private _exactTypeMatch As Boolean
        Public Property ExactTypeMatch As Boolean
            Get
                Return _exactTypeMatch
            End Get
            Set
                If Value = _exactTypeMatch Then Return
                _exactTypeMatch = Value
                OnPropertyChanged()
                UpdateFilter()
            End Set
        End Property
#End Region

        Public Property IsDirty As Boolean
            Get
                Return _isDirty
            End Get
            Set(value As Boolean)
                If value = _isDirty Then Return
                _isDirty = value
                OnPropertyChanged()
            End Set
        End Property
        Public Property IsDirtyCount As Integer
            Get
                Return _isDirtyCount
            End Get
            Set(value As Integer)
                If value = _isDirtyCount Then Return
                _isDirtyCount = value
                OnPropertyChanged()
            End Set
        End Property
        Public ReadOnly Property RootItems As IEnumerable(Of ObjectSummaryViewModel)
            Get
                Return _rootItems
            End Get
        End Property

        Public Sub AddObject(value As IObjectAdapter) Implements IObjectManager.AddObject
            _package.AddObject(value)
            ' Made visible at once; the following Initialize reuses it from _Items rather than
            ' scanning the exports again.
            Dim vm = New ObjectSummaryViewModel(_package, value, _dialogService, _gameComponent, _externalStorageResolver, _isSinglePackage) With {.IsVisible = True}
            AddHandler vm.PropertyChanged, AddressOf OnObjectPropertyChanged
            AddItem(vm)
            _isLoaded = False
            Initialize()
            ' Selection is found by export reference after the rebuild, since Initialize may
            ' reorder items.
            SelectedItem = Items.FirstOrDefault(Function(x) ReferenceEquals(x.ObjectExport, value.ExportObject))
            UpdateIsDirty()
        End Sub
        Public Sub AddObjects(values As IEnumerable(Of IObjectAdapter)) Implements IObjectManager.AddObjects
            For Each value In values
                _package.AddObject(value)
                Dim vm = New ObjectSummaryViewModel(_package, value, _dialogService, _gameComponent, _externalStorageResolver, _isSinglePackage) With {.IsVisible = True}
                AddHandler vm.PropertyChanged, AddressOf OnObjectPropertyChanged
                ' Unlike AddObject, the batch path creates each detail eagerly, which
                ' LoadGamePatch relies on for the new objects it passes in.
                vm.CreateDetail()
                AddItem(vm)
            Next value
            ' One rebuild for the whole batch instead of one per object.
            _isLoaded = False
            Initialize()
            UpdateIsDirty()
        End Sub
        Public Sub RemoveObject(value As IObjectAdapter) Implements IObjectManager.RemoveObject
            _package.RemoveObject(value)
            Dim vm = _Items.FirstOrDefault(Function(x) ReferenceEquals(value.ExportObject, x.ObjectExport))
            ' The index is captured before removal so selection falls to the preceding item;
            ' removing Index 5 selects Index 4, and removing Index 0 finds no -1 and leaves
            ' nothing selected.
            Dim index = vm.Index
            RemoveHandler vm.PropertyChanged, AddressOf OnObjectPropertyChanged
            vm.Dispose()
            RemoveItem(vm)
            _isLoaded = False
            Initialize()
            SelectedItem = Items.FirstOrDefault(Function(x) x.Index = index - 1)
            UpdateIsDirty()
        End Sub

        Public Overrides Sub Initialize()
            If Not _isLoaded Then
                Dim packageExports = _package.ObjectExports
                Dim totalCount = packageExports.Count()
                ' One progress update per roughly 1/400 of the exports: 10,000 exports give a step
                ' of 25, while 100 exports give CInt(0.25) = 0, raised to 1.
                Dim progressStep = Math.Max(1, CInt(totalCount / 400))
                Busyness.SetBusyness("Loading objects...", totalCount)
                OnPropertyChanged(NameOf(IsBusy))

                Dim vms = New List(Of ObjectSummaryViewModel)()
                ' The first load creates a summary for each export; later loads reuse the existing
                ' summaries.
                If _Items Is Nothing Then
                    For index = 0 To totalCount - 1
                        Dim packageExport = packageExports(index)

                        Dim vm = New ObjectSummaryViewModel(_package, packageExport, _dialogService, _gameComponent, _externalStorageResolver, _isSinglePackage)
                        AddHandler vm.PropertyChanged, AddressOf OnObjectPropertyChanged
                        AddToParentIndex(vm)
                        vms.Add(vm)

                        If index Mod progressStep = 0 Then Busyness.SetProgress(index + 1, Nothing)
                    Next
                Else
                    ' Cleared so the groups reflect current ParentGroupIndex values instead of
                    ' accumulating duplicates from the previous load.
                    _groupDico.Clear()

                    ' Sorted by export index because the loop below reads vms by position as if it
                    ' were the export index used for the _groupDico keys.
                    vms.AddRange(_Items.OrderBy(Function(x) x.ObjectExport.Index))
                    For Each vm In vms
                        AddToParentIndex(vm)
                        vm.Reset()
                    Next
                End If

                Busyness.SetBusyness("Initializing objects...", totalCount)
                For index = 0 To totalCount - 1
                    Dim vm = vms(index)
                    ' Only summaries that some child names as its parent receive children, and
                    ' those children are sorted by name.
                    If _groupDico.ContainsKey(index) Then vm.Initialize(_groupDico(index).OrderBy(Function(x) x.Name).ToArray())

                    If index Mod progressStep = 0 Then Busyness.SetProgress(index + 1, Nothing)
                Next
                ' Roots are summaries with no parent group index, ordered by name before building
                ' their index.
                Dim rootVms As ObjectSummaryViewModel() = vms.Where(Function(x) Not x.ParentGroupIndex.HasValue).OrderBy(Function(x) x.Name).ToArray()
                Dim idx = 0
                For Each vm In rootVms
                    vm.BuildIndex(idx)
                Next
                ' LoadItems on the first load, RefreshItems when the collection already exists;
                ' both receive the summaries ordered by Index.
                If _Items Is Nothing Then
                    LoadItems(vms.OrderBy(Function(x) x.Index).ToArray())
                Else
                    RefreshItems(vms.OrderBy(Function(x) x.Index).ToArray())
                End If

                Busyness.SetIdleness()
                OnPropertyChanged(NameOf(RootItems))
                OnPropertyChanged(NameOf(IsBusy))

                ' Set only after the rebuild completes, so a later call reaches just the base
                ' Initialize.
                _isLoaded = True
            End If
            MyBase.Initialize()
        End Sub

        Public Function GetPackagePatchEntry() As IEnumerable(Of ObjectUpdate)
            Dim objectUpdates As New List(Of ObjectUpdate)
            ' Only dirty summaries contribute, one update each.
            For Each vm In _Items.Where(Function(x) x.IsDirty).ToArray()
                objectUpdates.Add(vm.GetPackagePatchEntry())
            Next vm
            Return objectUpdates
        End Function
        Public Sub LoadGamePatch(objectUpdates As IEnumerable(Of ObjectUpdate), originalExportCount As Integer)
            ' Exports past the original count are new: with originalExportCount 100, lastIndex is
            ' 99, so an update for export 100 creates a new object while one for export 42 patches
            ' the existing summary.
            Dim lastIndex = originalExportCount - 1
            ' One remapper is shared by all updates in this call.
            Dim remapper As New NullReferenceRemapper()
            Dim newPkgObjs As New List(Of IObjectAdapter)
            ' Ascending export order means new objects are created, and later added, in export
            ' order.
            For Each objUpdate In objectUpdates.OrderBy(Function(x) x.ObjectExportIndex).ToArray()
                Dim isNewObj = objUpdate.ObjectExportIndex > lastIndex
                Dim pkgExport = _package.ObjectExports(objUpdate.ObjectExportIndex)
                Dim newPkgObj As IObjectAdapter = Nothing
                If isNewObj Then
                    newPkgObj = _package.CreateObjectAdapter(pkgExport)
                    newPkgObj.IsNew = True
                    ' New objects read the update with the package's name provider; existing
                    ' objects go through their summary's LoadGamePatch.
                    newPkgObj.LoadObjectUpdate(objUpdate, _package.Names.NameProvider, remapper)
                    newPkgObjs.Add(newPkgObj)
                Else
                    Dim vm = _Items.FirstOrDefault(Function(x) ReferenceEquals(x.ObjectExport, pkgExport))
                    ' The detail must exist before the summary can apply the patch.
                    vm.CreateDetail()
                    vm.LoadGamePatch(objUpdate, remapper)
                End If
            Next
            ' Registers all new objects with the package and rebuilds once; with no new objects it
            ' still reruns Initialize.
            AddObjects(newPkgObjs)
        End Sub

        Public Function Save() As IEnumerable(Of ObjectUpdateResult)
            Dim res As New List(Of ObjectUpdateResult)
            For Each vm In _Items.Where(Function(x) x.IsDirty).ToArray()
                Dim r = vm.Save()
                ' Summaries that return Nothing add no entry to the result.
                If r IsNot Nothing Then res.Add(r)
            Next vm
            Return res
        End Function
        Protected Overrides Function CreateDetail(item As ObjectSummaryViewModel) As Objects.MainViewModel
            Return item.CreateDetail()
        End Function
        Protected Overrides Sub DisposeDetail(detail As Objects.MainViewModel)
            ' A detail with unsaved changes stays attached to its summary; otherwise the summary
            ' matched by export reference drops its detail.
            If detail.IsDirty Then Return
            _Items.First(Function(x) ReferenceEquals(x.ObjectExport, detail.ObjectExport)).ClearDetail()
        End Sub
        Protected Overrides Sub OnDispose()
            If _Items IsNot Nothing Then
                ' Works on a copy; each summary is unhooked before it is disposed.
                _Items.ToList().ForEach(Sub(x)
                                            RemoveHandler x.PropertyChanged, AddressOf OnObjectPropertyChanged
                                            x.Dispose()
                                        End Sub)
            End If

            MyBase.OnDispose()
        End Sub

        Private Sub AddToParentIndex(vm As ObjectSummaryViewModel)
            ' Root summaries are not added to any group.
            If Not vm.ParentGroupIndex.HasValue Then Return
            If _groupDico.ContainsKey(vm.ParentGroupIndex.Value) Then
                _groupDico(vm.ParentGroupIndex.Value).Add(vm)
            Else
                _groupDico.Add(vm.ParentGroupIndex.Value, New List(Of ObjectSummaryViewModel) From {vm})
            End If
        End Sub
#Region "BaseClass"
        Protected Overrides Function IsFiltered(item As ObjectSummaryViewModel, searchFilter As String) As Boolean
            ' Case-insensitive substring match on GroupPath.
            Return item.GroupPath.ToLower().Contains(searchFilter.ToLower())
        End Function
        Protected Overrides Function GetSubFilteredItems(items As IEnumerable(Of ObjectSummaryViewModel), isFiltering As Boolean) As IEnumerable(Of ObjectSummaryViewModel)
            ' A type filter narrows the items further and forces filtering mode even when the text
            ' filter produced none.
            If Not String.IsNullOrEmpty(_typeSearchFilter) Then
                If ExactTypeMatch Then
                    items = items.Where(Function(x) x.Type.ToLower().Equals(_typeSearchFilter.ToLower())).ToArray()
                Else
                    items = items.Where(Function(x) x.Type.ToLower().Contains(_typeSearchFilter.ToLower())).ToArray()
                End If
                ' This changes only the local parameter, which decides the branch below.
                isFiltering = True
            End If

            If isFiltering Then
                ' Hides every summary, then marks the matching ones.
                _Items.ToList().ForEach(Sub(x) x.SetFilter(False))
                items.ToList().ForEach(Sub(x) x.SetFilter(True))
            Else
                _Items.ToList().ForEach(Sub(x) x.ClearFilter())
                ' After the filters are cleared, a selection that is still hidden is either
                ' replaced by its visible parent or expanded into view.
                If SelectedItem IsNot Nothing AndAlso Not SelectedItem.IsVisible Then
                    If _isExpanding Then
                        SelectedItem = DirectCast(SelectedItem.GetFirstVisibleParent(), ObjectSummaryViewModel)
                    Else
                        SelectedItem.AutoExpand(False)
                    End If
                End If
            End If

            ' The result is every visible summary in _Items, whose visibility the SetFilter or
            ' ClearFilter calls above have just set.
            Return _Items.Where(Function(x) x.IsVisible).ToArray()
        End Function
#End Region
#Region "Event Handler"
        Private Sub OnObjectPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
            If e.PropertyName = NameOf(ObjectSummaryViewModel.IsDirty) Then
                UpdateIsDirty()
            ElseIf e.PropertyName = NameOf(ObjectSummaryViewModel.IsExpanded) Then
                ' The flag is on only for the duration of this refilter.
                _isExpanding = True
                UpdateFilter()
                _isExpanding = False
            End If
        End Sub
        Private Sub UpdateIsDirty()
            ' Recounted across all summaries on each change, so the count stays exact after adds
            ' and removals.
            IsDirtyCount = _Items.Count(Function(x) x.IsDirty)
            IsDirty = IsDirtyCount > 0
        End Sub
#End Region

        Private ReadOnly Property Busyness As IBusynessService
            Get
                ' Looked up from the service locator on every access.
                Return ServiceLocator.Instance.GetService(Of IBusynessService)()
            End Get
        End Property
    End Class
End Namespace
