' Lists every import of a package as filterable rows and preselects the one named by a negative
' signed reference. Rows are built in package order, so Index matches the import position. The
' IsFiltered override matches the general search text against object names, and
' GetSubFilteredItems narrows by type and then by package. Each of the two filter properties calls
' UpdateFilter when it changes. The caller's optional class name filter seeds the type filter.
Imports EVBENIA.Presentation
Imports UPK.Utils.Adapters

Namespace Packages.Dialogs.SelectObjectReferences
    Public Class SelectObjectImportViewModel
        Inherits FilteredCollectionViewModelBase(Of ObjectImportViewModel)

        Private ReadOnly _package As IPackageAdapter
        Public Sub New(package As IPackageAdapter, reference As Integer, Optional classNameFilter As String = Nothing)
            If package Is Nothing Then
                Throw New ArgumentNullException(NameOf(package))
            End If

            _package = package

            Dim innerList As New List(Of ObjectImportViewModel)
            For i As Integer = 0 To _package.ObjectImports.Count - 1
                Dim item As IObjectImportAdapter = _package.ObjectImports(i)
                innerList.Add(New ObjectImportViewModel(i, item))
            Next
            LoadItems(innerList)

            ' Only a negative reference targets imports: -3 gives index 2, while 0, positives or
            ' values past the end leave nothing selected.
            If reference < 0 Then
                Dim index As Integer = (-1 * reference) - 1
                If index >= 0 AndAlso index <= innerList.Count - 1 Then
                    SelectedItem = innerList(index)
                End If
            End If

            ' The caller's class name filter is matched against each import's type name, and
            ' assigning it through the property triggers UpdateFilter when it is non-empty.
            TypeSearchFilter = classNameFilter
        End Sub

        Private _packageSearchFilter As String
        Public Property PackageSearchFilter As String
            Get
                Return _packageSearchFilter
            End Get
            Set(value As String)
                ' Nothing and empty compare equal in VB, so switching between them does not
                ' refilter.
                If value <> _packageSearchFilter Then
                    _packageSearchFilter = value
                    OnPropertyChanged(NameOf(PackageSearchFilter))

                    UpdateFilter()
                End If
            End Set
        End Property

        Private _typeSearchFilter As String
        Public Property TypeSearchFilter As String
            Get
                Return _typeSearchFilter
            End Get
            Set(value As String)
                If value <> _typeSearchFilter Then
                    _typeSearchFilter = value
                    OnPropertyChanged(NameOf(TypeSearchFilter))

                    UpdateFilter()
                End If
            End Set
        End Property

        Protected Overrides Function IsFiltered(item As ObjectImportViewModel, searchFilter As String) As Boolean
            ' As with exports, only the row's name is lowercased and searchFilter is used as
            ' passed.
            Return item.Name.ToLower.Contains(searchFilter)
        End Function

        Protected Overrides Function GetSubFilteredItems(items As IEnumerable(Of ObjectImportViewModel), isFiltering As Boolean) As IEnumerable(Of ObjectImportViewModel)
            ' Type narrowing always runs first. A set package filter then keeps only rows whose
            ' package name contains it, ignoring case, so type "texture" with package "core"
            ' requires both to match.
            If String.IsNullOrEmpty(_packageSearchFilter) Then
                Return GetTypeSubFilteredItems(items)
            End If

            Return GetTypeSubFilteredItems(items).Where(Function(x) x.PackageName.ToLower.Contains(_packageSearchFilter.ToLower))
        End Function

        Private Function GetTypeSubFilteredItems(items As IEnumerable(Of ObjectImportViewModel)) As IEnumerable(Of ObjectImportViewModel)
            ' With no type filter, the rows are copied into an array as a fixed snapshot.
            ' Otherwise a case-insensitive substring test on TypeName is applied through a
            ' deferred LINQ Where.
            If String.IsNullOrEmpty(_typeSearchFilter) Then
                Return items.ToArray
            End If

            Return items.Where(Function(x) x.TypeName.ToLower.Contains(_typeSearchFilter.ToLower))
        End Function
    End Class
End Namespace
