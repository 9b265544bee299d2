' Presents the package's object-import table as a filterable list of ObjectImportViewModel rows.
' It supplies the table-specific hooks the generic base calls to enumerate, create, add and remove
' import entries. Three extra search filters (package, type and owner) each rerun UpdateFilter
' when changed. GetSubFilteredItems chains them alongside the name match in IsFiltered.
' GetPackagePatchEntry and LoadGamePatch convert between the rows and a TableUpdate: the first
' collects dirty rows, the second replays new entries in index order.
Imports EVBENIA.Presentation
Imports UPK.Utils
Imports UPK.Utils.GamePatches
Imports UPK.Utils.Adapters

Namespace Packages
Public Class ObjectImportsViewModel
    Inherits TableViewModelBase(Of ObjectImportViewModel, IObjectImportAdapter, Dialogs.CreateObjectImportViewModel)

    Private _packageSearchFilter As String
    Private _typeSearchFilter As String
    Private _ownerSearchFilter As String

    Public Sub New(package As IPackageAdapter, dialogService As IPackageDialogService)
        MyBase.New(package, dialogService)
    End Sub

    Public Property PackageSearchFilter As String
        Get
            Return _packageSearchFilter
        End Get
        Set(value As String)
            ' VB string comparison treats Nothing and "" as equal, so switching between them
            ' raises no change and no refilter.
            If value <> _packageSearchFilter Then
                _packageSearchFilter = value
                OnPropertyChanged("PackageSearchFilter")
                UpdateFilter()
            End If
        End Set
    End Property

    Public Property TypeSearchFilter As String
        Get
            Return _typeSearchFilter
        End Get
        Set(value As String)
            If value <> _typeSearchFilter Then
                _typeSearchFilter = value
                OnPropertyChanged("TypeSearchFilter")
                UpdateFilter()
            End If
        End Set
    End Property

    Public Property OwnerSearchFilter As String
        Get
            Return _ownerSearchFilter
        End Get
        Set(value As String)
            If value <> _ownerSearchFilter Then
                _ownerSearchFilter = value
                OnPropertyChanged("OwnerSearchFilter")
                UpdateFilter()
            End If
        End Set
    End Property

    Public Function GetPackagePatchEntry() As TableUpdate(Of UPK.Utils.Packages.FObjectImport)
        ' Counts the rows that came from the package rather than being added, e.g. 10 loaded plus
        ' 2 added gives 10.
        Dim newEntries = _items.Count(Function(x) Not x.IsNew)
        ' Only dirty rows produce entry updates; a clean row contributes nothing to the patch.
        Dim entryUpdates = _items.Where(Function(x) x.IsDirty).
            Select(Function(x) x.GetEntryUpdate()).
            ToArray()
        Return New TableUpdate(Of UPK.Utils.Packages.FObjectImport)(newEntries, entryUpdates)
    End Function

    Public Sub LoadGamePatch(tableUpdate As TableUpdate(Of UPK.Utils.Packages.FObjectImport))
        ' Sorted by index so new entries are appended in their recorded order. An update entry
        ' throws partway through, and entries added before it stay added.
        For Each entryUpdate In tableUpdate.Entries.OrderBy(Function(x) x.Index).ToArray
            If entryUpdate.IsNew Then
                Dim entry = _package.CreateObjectImportEntry(entryUpdate.Value)
                AddEntry(entry)
            Else
                Throw New InvalidOperationException("LoadGamePatch: Object import udpate is not supported")
            End If
        Next
    End Sub

    Protected Overrides Function CreateSummaryViewModel(index As Integer, item As IObjectImportAdapter, profile As PackageProfiles.IPackageProfile, isNew As Boolean) As ObjectImportViewModel
        Return New ObjectImportViewModel(index, item, profile, _dialogService, isNew)
    End Function

    Protected Overrides Function GetPackageEntries(package As IPackageAdapter) As IEnumerable(Of IObjectImportAdapter)
        Return package.ObjectImports
    End Function

    Protected Overrides Function CreateEntry(package As IPackageAdapter, dialog As Dialogs.CreateObjectImportViewModel, lastItem As ObjectImportViewModel) As IObjectImportAdapter
        Dim owner = UPK.Utils.Core.UObjectReference.Create(dialog.OwnerRef)
        ' The last argument of FObjectImport.Create is passed as Nothing.
        Dim value = UPK.Utils.Packages.FObjectImport.Create(package.Profile, dialog.PackageName, dialog.TypeName, dialog.Name, owner, Nothing)
        Return package.CreateObjectImportEntry(value)
    End Function

    Protected Overrides Sub AddPackageEntry(package As IPackageAdapter, entry As IObjectImportAdapter)
        package.AddObjectImportEntry(entry)
    End Sub

    Protected Overrides Sub RemovePackageEntry(package As IPackageAdapter, entryIndex As Integer, vm As ObjectImportViewModel)
        package.RemoveObjectImportEntry(entryIndex)
    End Sub

    Protected Overrides Function IsFiltered(item As ObjectImportViewModel, searchFilter As String) As Boolean
        ' The item name is lower-cased but the filter is compared as given, so it only matches if
        ' the filter is already lower case.
        Return item.Name.ToLower.Contains(searchFilter)
    End Function

    Protected Overrides Function CreateEntryDialogViewModel(dialogService As IPackageDialogService) As Dialogs.CreateObjectImportViewModel
        Return dialogService.CreateNewObjectImportViewModel()
    End Function

    Protected Overrides Function GetSubFilteredItems(items As IEnumerable(Of ObjectImportViewModel), isFiltering As Boolean) As IEnumerable(Of ObjectImportViewModel)
        ' Filters are applied owner first, then type, then package, and an empty filter is
        ' skipped. E.g. package "core" with the other two empty keeps only rows whose package name
        ' contains "core", ignoring case.
        If String.IsNullOrEmpty(_packageSearchFilter) Then
            Return GetTypeSubFilteredItems(items)
        Else
            Return GetTypeSubFilteredItems(items).Where(Function(x) x.PackageName.ToLower().Contains(_packageSearchFilter.ToLower()))
        End If
    End Function

    Private Function GetTypeSubFilteredItems(items As IEnumerable(Of ObjectImportViewModel)) As IEnumerable(Of ObjectImportViewModel)
        If String.IsNullOrEmpty(_typeSearchFilter) Then
            Return GetOwnerSubFilteredItems(items)
        Else
            Return GetOwnerSubFilteredItems(items).Where(Function(x) x.TypeName.ToLower().Contains(_typeSearchFilter.ToLower()))
        End If
    End Function

    Private Function GetOwnerSubFilteredItems(items As IEnumerable(Of ObjectImportViewModel)) As IEnumerable(Of ObjectImportViewModel)
        If String.IsNullOrEmpty(_ownerSearchFilter) Then
            Return items
        Else
            Return items.Where(Function(x) x.OwnerName.ToLower().Contains(_ownerSearchFilter.ToLower()))
        End If
    End Function
End Class
End Namespace
