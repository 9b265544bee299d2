' Lists every export of a package as filterable rows and preselects the one named by a positive
' signed reference. Rows are built in package order, so each row's Index matches its export
' position. The IsFiltered override matches the general search text against object names, and the
' GetSubFilteredItems override narrows the rows further by class name. Changing ClassSearchFilter
' calls UpdateFilter so the new class filter takes effect.
Imports EVBENIA.Presentation
Imports UPK.Utils.Adapters

Namespace Packages.Dialogs.SelectObjectReferences
    Public Class SelectObjectExportViewModel
        Inherits FilteredCollectionViewModelBase(Of ObjectExportViewModel)

        Public Sub New(package As IPackageAdapter, reference As Integer, Optional classNameFilter As String = Nothing)
            If package Is Nothing Then
                Throw New ArgumentNullException(NameOf(package))
            End If


            Dim innerList As New List(Of ObjectExportViewModel)
            For i As Integer = 0 To package.ObjectExports.Count - 1
                Dim item As IObjectExportAdapter = package.ObjectExports(i)
                innerList.Add(New ObjectExportViewModel(i, item))
            Next
            LoadItems(innerList)

            ' Only a positive reference targets exports: reference 5 selects index 4, while 0,
            ' negatives or values past the end leave nothing selected.
            If reference > 0 Then
                Dim index As Integer = reference - 1
                If index >= 0 AndAlso index <= innerList.Count - 1 Then
                    SelectedItem = innerList(index)
                End If
            End If

            ' Assigned through the property so that a non-empty filter triggers UpdateFilter; a
            ' Nothing filter leaves the field unchanged and skips the refresh.
            ClassSearchFilter = classNameFilter

        End Sub


        Private _classSearchFilter As String
        Public Property ClassSearchFilter As String
            Get
                Return _classSearchFilter
            End Get
            Set(value As String)
                ' VB string comparison treats Nothing and empty as equal, so switching between
                ' them does not refilter.
                If value <> _classSearchFilter Then
                    _classSearchFilter = value
                    OnPropertyChanged(NameOf(ClassSearchFilter))

                    UpdateFilter()
                End If
            End Set
        End Property

        Protected Overrides Function IsFiltered(item As ObjectExportViewModel, searchFilter As String) As Boolean
            ' Only the row's name is lowercased; searchFilter is compared exactly as it is passed
            ' in.
            Return item.Name.ToLower.Contains(searchFilter)
        End Function

        Protected Overrides Function GetSubFilteredItems(items As IEnumerable(Of ObjectExportViewModel), isFiltering As Boolean) As IEnumerable(Of ObjectExportViewModel)
            ' An empty or Nothing class filter passes every row; otherwise the test is a
            ' case-insensitive substring match, so "mesh" keeps a row of class "SkeletalMesh".
            If String.IsNullOrEmpty(_classSearchFilter) Then
                Return items
            End If

            Return items.Where(Function(x) x.ClassName.ToLower.Contains(_classSearchFilter.ToLower))
        End Function
    End Class
End Namespace
