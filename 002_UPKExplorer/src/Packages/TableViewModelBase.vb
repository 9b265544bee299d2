' Keeps a filterable list of row view models in step with one kind of table in a package.
' Initialize builds the rows once from the package and records their total EntrySize as a
' baseline. AddEntry and RemoveEntry change the list and the package together. While a row is in
' the list, its PropertyChanged and Deleted events are hooked, so a change to its dirty flag or
' size recomputes IsDirty, IsDirtyCount, SizeDiff and IsOversized. Derived classes supply how
' entries are read, created, added and removed.
Imports EVBENIA.Presentation
Imports EVBENIA.Presentation.Dialogs
Imports UPK.Utils.Adapters
Imports UPK.Utils.PackageProfiles

Namespace Packages
Public MustInherit Class TableViewModelBase(Of TSummary As TableItemViewModelBase, TEntry)
    Inherits FilteredCollectionViewModelBase(Of TSummary)

    Protected ReadOnly _package As IPackageAdapter

    ''' <summary>
    ''' Set once the rows are built, so a later Initialize call keeps the existing rows and the size
    ''' baseline.
    ''' </summary>
    Protected _isLoaded As Boolean

    Public Sub New(package As IPackageAdapter)
        If package Is Nothing Then Throw New ArgumentNullException(NameOf(package))

        _package = package
    End Sub

#Region "Databinding Members"

    Private _isDirty As Boolean

    Public Property IsDirty As Boolean
        Get
            Return _isDirty
        End Get
        Set(value As Boolean)
            If value <> _isDirty Then
                _isDirty = value

                OnPropertyChanged()
            End If
        End Set
    End Property


    Private _isDirtyCount As Integer

    Public Property IsDirtyCount As Integer
        Get
            Return _isDirtyCount
        End Get
        Set(value As Integer)
            If value <> _isDirtyCount Then
                _isDirtyCount = value

                OnPropertyChanged()
            End If
        End Set
    End Property

    ''' <summary>
    ''' _totalLenght is the summed EntrySize at load time and stays fixed; _updatedLenght is the
    ''' current sum, recomputed on every size change.
    ''' </summary>
    Protected _totalLenght As Long
    Protected _updatedLenght As Long

    Private _sizeDiff As Integer

    Public Property SizeDiff As Integer
        Get
            Return _sizeDiff
        End Get
        Set(value As Integer)
            If _sizeDiff <> value Then
                _sizeDiff = value

                OnPropertyChanged()
            End If
        End Set
    End Property

    Private _isOversized As Boolean

    Public Property IsOversized As Boolean
        Get
            Return _isOversized
        End Get
        Set(value As Boolean)
            If value <> _isOversized Then
                _isOversized = value

                OnPropertyChanged()
                ' IsValid is announced too, so bindings re-read it whenever the oversize state
                ' flips.
                OnPropertyChanged(NameOf(IsValid))
            End If
        End Set
    End Property

    Public ReadOnly Property IsValid As Boolean
        Get
            Return True
        End Get
    End Property

#End Region

#Region "Populating and Saving"

    Public Overrides Sub Initialize()
        If Not _isLoaded Then
            Dim items As New List(Of TSummary)
            Dim entries As IEnumerable(Of TEntry) = GetPackageEntries(_package)
            ' Rows loaded from the package get their position as Index and are not marked new, so
            ' undo on them restores rather than deletes.
            For index = 0 To entries.Count - 1
                Dim entry As TEntry = entries(index)

                Dim vm = CreateSummaryViewModel(index, entry, _package.Profile, False)
                AddHandler vm.PropertyChanged, AddressOf OnItemPropertyChanged
                AddHandler vm.Deleted, AddressOf OnItemDeleted

                items.Add(vm)
            Next

            ' Baseline for SizeDiff, taken only here, so later additions count as growth.
            _totalLenght = items.Sum(Function(x) x.EntrySize)

            LoadItems(items)

            _isLoaded = True
        End If

        ' Runs on every call, even when the rows were already built.
        MyBase.Initialize()
    End Sub

    Public Sub Save()
        _items.ToList.ForEach(Sub(x) x.Save())
    End Sub

    Protected Sub AddEntry(entry As TEntry)
        ' The current row count becomes the new row's Index, which matches the position it takes
        ' at the end of the list.
        Dim vm = CreateSummaryViewModel(_items.Count, entry, _package.Profile, True)
        AddHandler vm.PropertyChanged, AddressOf OnItemPropertyChanged
        AddHandler vm.Deleted, AddressOf OnItemDeleted

        AddItem(vm)
        AddPackageEntry(_package, entry)

        UpdateDataSize()

        ' Set after the handlers are attached, so the change reaches UpdateIsDirty and the new row
        ' counts as dirty; because isNew is True, its undo deletes it again.
        vm.IsDirty = True
    End Sub

    Protected Sub RemoveEntry(vm As TSummary)
        RemoveHandler vm.PropertyChanged, AddressOf OnItemPropertyChanged
        RemoveHandler vm.Deleted, AddressOf OnItemDeleted
        vm.Dispose()

        ' The position must be read before RemoveItem, because afterwards the row is no longer in
        ' the list; the same position is passed to RemovePackageEntry.
        Dim packageIndex = _items.ToList.IndexOf(vm)
        RemoveItem(vm)
        RemovePackageEntry(_package, packageIndex, vm)

        ' We need to shift all view models after the one we just removed position by 1
        For index = packageIndex To _items.Count - 1
            _items(index).DecreaseIndex()
        Next

        ' The removed row's handlers are already gone, so the dirty count and size are recomputed
        ' here rather than through its events.
        UpdateIsDirty()
        UpdateDataSize()
    End Sub

    Protected Overrides Sub OnDispose()
        _items?.ToList.ForEach(
            Sub(x)
                RemoveHandler x.PropertyChanged, AddressOf OnItemPropertyChanged
                RemoveHandler x.Deleted, AddressOf OnItemDeleted
                x.Dispose()
            End Sub)

        MyBase.OnDispose()
    End Sub

#End Region

    ''' <summary>
    ''' Raised by a row's undo when that row was new.
    ''' </summary>
    Private Sub OnItemDeleted(sender As Object, e As EventArgs)
        Dim vm As TSummary = CType(sender, TSummary)
        RemoveEntry(vm)
    End Sub

    Private Sub OnItemPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        Select Case e.PropertyName
            Case NameOf(TableItemViewModelBase.IsDirty)
                UpdateIsDirty()
            Case NameOf(TableItemViewModelBase.EntrySize)
                UpdateDataSize()
            Case Else
                Return
        End Select
    End Sub

    Private Sub UpdateIsDirty()
        IsDirtyCount = _items.Count(Function(x) x.IsDirty)
        IsDirty = IsDirtyCount > 0
    End Sub

    Private Sub UpdateDataSize()
        ' With a baseline of 100, rows now summing to 124 give SizeDiff 24 and IsOversized True; a
        ' sum of 90 gives -10 and False.
        _updatedLenght = _items.Sum(Function(x) x.EntrySize)

        SizeDiff = _updatedLenght - _totalLenght
        IsOversized = SizeDiff > 0
    End Sub

    Protected MustOverride Function CreateSummaryViewModel(index As Integer, item As TEntry, profile As IPackageProfile, isNew As Boolean) As TSummary
    Protected MustOverride Function GetPackageEntries(package As IPackageAdapter) As IEnumerable(Of TEntry)
    Protected MustOverride Sub AddPackageEntry(package As IPackageAdapter, entry As TEntry)
    Protected MustOverride Sub RemovePackageEntry(package As IPackageAdapter, entryIndex As Integer, vm As TSummary)

End Class
''' <summary>
''' A table whose rows can be added: AddCommand shows the create dialog and, unless it was
''' cancelled, appends the entry built from it after the last row.
''' </summary>
Public MustInherit Class TableViewModelBase(Of TSummary As TableItemViewModelBase, TEntry, TDialog As CancellableDialogViewModelBase)
    Inherits TableViewModelBase(Of TSummary, TEntry)

    Protected ReadOnly _dialogService As IPackageDialogService

    Public Sub New(package As IPackageAdapter, dialogService As IPackageDialogService)
        MyBase.New(package)

        _dialogService = dialogService
        _AddCommand = New AsyncRelayCommand(AddressOf AddCommandExecuteAsync)
    End Sub

    Public ReadOnly Property AddCommand As System.Windows.Input.ICommand

    Private Async Function AddCommandExecuteAsync() As System.Threading.Tasks.Task
        Dim dialog = CreateEntryDialogViewModel(_dialogService)
        Await _dialogService.ShowDialogAsync(dialog)
        If Not dialog.IsCancelled Then
            ' LastOrDefault passes Nothing when the table has no rows.
            AddEntry(CreateEntry(_package, dialog, _items.LastOrDefault()))
        End If
    End Function

    Protected MustOverride Function CreateEntryDialogViewModel(dialogService As IPackageDialogService) As TDialog
    Protected MustOverride Function CreateEntry(package As IPackageAdapter, dialog As TDialog, lastItem As TSummary) As TEntry

End Class
End Namespace
