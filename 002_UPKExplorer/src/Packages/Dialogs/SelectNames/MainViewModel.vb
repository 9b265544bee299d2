' Drives a name picker in which every name becomes an indexed row, a case-insensitive search
' narrows the rows, and the chosen name plus a suffix produce Preview. Selection and suffix
' changes rerun UpdatePreview; filter changes rerun UpdateFilter, which keeps the selection within
' the visible rows. Confirming requires a real change from the starting index or suffix.
Imports EVBENIA.Presentation.Dialogs
Imports UPK.Utils

Namespace Packages.Dialogs.SelectNames
    Public Class MainViewModel
        Inherits CancellableDialogViewModelBase

        Private _nameIndex As Integer
        Private _originalSuffix As Integer

        Private _preview As String
        Private _selectedItem As NameViewModel
        Private _items As IEnumerable(Of NameViewModel)
        Private _filteredItems As IEnumerable(Of NameViewModel)
        Private _suffix As Integer
        Private _searchFilter As String
        Private _allowNone As Boolean

        Public Sub New(names As IEnumerable(Of String), nameIndex As Integer, suffix As Integer, allowNone As Boolean, showSuffix As Boolean)
            Me._nameIndex = nameIndex
            Me._originalSuffix = suffix
            Me._suffix = suffix
            Me._allowNone = allowNone
            Dim rows = New List(Of NameViewModel)
            ' Each row's Index is its position in names, which is what _nameIndex is compared
            ' against.
            For i As Integer = 0 To names.Count - 1
                rows.Add(New NameViewModel(i, names(i)))
            Next

            ' An out-of-range nameIndex such as -1 leaves no selection; UpdateFilter then falls
            ' back to the first row.
            If nameIndex >= 0 AndAlso nameIndex <= rows.Count - 1 Then
                _selectedItem = rows(nameIndex)
            End If

            _items = rows
            UpdatePreview()
            ' This call must happen here, because Items reads _filteredItems, which stays Nothing
            ' until the first filter pass.
            UpdateFilter()
            Me.ShowSuffix = showSuffix
        End Sub

        Public Property SearchFilter As String
            Get
                Return _searchFilter
            End Get
            Set(value As String)
                If value <> _searchFilter Then
                    _searchFilter = value
                    OnPropertyChanged(NameOf(SearchFilter))
                    UpdateFilter()
                End If
            End Set
        End Property


        Public ReadOnly Property NameIndex As Integer
            Get
                Return _nameIndex
            End Get
        End Property

        Public Property Suffix As Integer
            Get
                Return _suffix
            End Get
            Set(value As Integer)
                If value <> _suffix Then
                    _suffix = value
                    UpdatePreview()
                    OnPropertyChanged(NameOf(Suffix))
                End If
            End Set
        End Property


        Public Property Preview As String
            Get
                Return _preview
            End Get
            Set(value As String)
                If value <> _preview Then
                    _preview = value
                    OnPropertyChanged(NameOf(Preview))
                End If
            End Set
        End Property

        Public ReadOnly Property ShowSuffix As Boolean

        Public ReadOnly Property Items As IEnumerable(Of NameViewModel)
            Get
                Return _filteredItems
            End Get
        End Property

        Public Property SelectedItem As NameViewModel
            Get
                Return _selectedItem
            End Get
            Set(value As NameViewModel)
                If Not ReferenceEquals(_selectedItem, value) Then
                    _selectedItem = value
                    UpdatePreview()
                    OnPropertyChanged(NameOf(SelectedItem))
                End If
            End Set
        End Property

        Protected Overrides Sub OnDispose()
            Items?.ToList.ForEach(Sub(x) x.Dispose())
            MyBase.OnDispose()
        End Sub

        Protected Overrides Function OpenCommandCanExecute() As Boolean
            If _selectedItem IsNot Nothing Then
                ' Requires a changed row or suffix and, unless allowNone was passed, a preview
                ' other than UConstants.None. Reselecting the original row with the original
                ' suffix gives False.
                Return (_selectedItem.Index <> _nameIndex OrElse _suffix <> _originalSuffix) AndAlso (_allowNone OrElse Preview <> UConstants.None)
            End If

            Return False
        End Function

        Private Sub UpdateFilter()
            If String.IsNullOrEmpty(_searchFilter) Then
                _filteredItems = _items.ToArray()
            Else
                ' Case-insensitive substring match, so the filter "mesh" keeps "SkelMesh_A"; an
                ' empty filter restores all rows.
                _filteredItems = _items.Where(Function(x) x.Value.ToLower.Contains(_searchFilter.ToLower)).ToArray
            End If

            ' If the filter hides the current row, the first visible row is selected instead, or
            ' Nothing when no row matches, which also clears Preview.
            If SelectedItem Is Nothing OrElse Not Items.Contains(SelectedItem) Then
                SelectedItem = Items.FirstOrDefault
            End If
            OnPropertyChanged(NameOf(Items))
        End Sub

        Private Sub UpdatePreview()
            If _selectedItem Is Nothing Then
                Preview = Nothing
                Return
            End If

            ' Suffix 0 means no suffix; otherwise the displayed number is one less, so "Mesh" with
            ' Suffix 3 previews "Mesh_2".
            If Suffix = 0 Then
                Preview = _selectedItem.Value
            Else
                Preview = $"{_selectedItem.Value}_{Suffix - 1}"
            End If
        End Sub

    End Class
End Namespace
