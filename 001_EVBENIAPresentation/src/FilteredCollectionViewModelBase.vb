''' <summary>
''' Keeps a full item list, a filtered view of it and the current selection for a searchable list.
''' Derived classes supply data through LoadItems, RefreshItems, AddItem or RemoveItem; each one
''' recomputes ItemCount and calls UpdateFilter, which applies IsFiltered and then the
''' GetSubFilteredItems hook, and moves the selection to the first visible item if the old one is
''' hidden. The second class adds a detail view model that is built for each selected item and
''' disposed when replaced.
''' </summary>
Public MustInherit Class FilteredCollectionViewModelBase(Of TSummary)
    Inherits ViewModelBase

    Protected Sub New()
    End Sub

    ''' <summary>
    ''' Complete unfiltered set; Items exposes only the filtered copy built by UpdateFilter.
    ''' </summary>
    Protected _items As IEnumerable(Of TSummary)
    Private _itemCount As Integer
    Private _selectedItem As TSummary
    Private _filteredItems As IEnumerable(Of TSummary)
    Private _searchFilter As String

    Public Property SearchFilter As String
        Get
            Return _searchFilter
        End Get
        Set(ByVal value As String)
            ' VB string equality treats Nothing and "" as equal, so switching between them does
            ' not refilter.
            If value = _searchFilter Then Return
            _searchFilter = value
            OnPropertyChanged()
            UpdateFilter()
        End Set
    End Property

    Public ReadOnly Property Items As IEnumerable(Of TSummary)
        Get
            Return _filteredItems
        End Get
    End Property

    Public ReadOnly Property ItemCount As Integer
        Get
            Return _itemCount
        End Get
    End Property

    Public Overridable Property SelectedItem As TSummary
        Get
            Return _selectedItem
        End Get
        Set(ByVal value As TSummary)
            ' Compared by reference identity, so an equal but distinct instance still counts as a
            ' change.
            If Object.ReferenceEquals(value, _selectedItem) Then Return
            _selectedItem = value
            OnPropertyChanged()
        End Set
    End Property

    Public Overridable Sub Initialize()
        Me.SelectedItem = _items.FirstOrDefault
    End Sub

    Protected Sub AddItem(ByVal item As TSummary)
        If item Is Nothing Then Throw New ArgumentNullException(NameOf(item))

        ' Appending and then materialising replaces the sequence with a new array rather than
        ' changing the old one.
        _items = _items.Append(item).ToArray

        _itemCount = _items.Count
        OnPropertyChanged(NameOf(ItemCount))

        ' Refresh visible list
        UpdateFilter()
    End Sub

    Protected Sub RemoveItem(ByVal item As TSummary)
        If item Is Nothing Then Throw New ArgumentNullException(NameOf(item))

        ' Except is a set operation, so it removes the item and also collapses duplicates: {a, b,
        ' a, c} minus b gives {a, c}.
        _items = _items.Except({item}).ToArray

        _itemCount = _items.Count
        OnPropertyChanged(NameOf(ItemCount))

        ' Refresh visible list
        UpdateFilter()
    End Sub

    Protected Sub RefreshItems(ByVal items As IEnumerable(Of TSummary))
        _items = items
        _itemCount = items.Count
        OnPropertyChanged(NameOf(ItemCount))

        ' Refresh visible list
        UpdateFilter()
    End Sub

    ''' <summary>
    ''' The old child view models are disposed before the new sequence is swapped in.
    ''' </summary>
    Protected Sub LoadItems(ByVal items As IEnumerable(Of TSummary))
        ' Dispose children VM
        If _items IsNot Nothing Then
            _items.OfType(Of IDisposable).ToList.ForEach(Sub(x) x.Dispose())
        End If

        RefreshItems(items)
    End Sub

    Protected Overrides Sub OnDispose()
        ' Dispose all children VM
        If _items IsNot Nothing Then
            _items.OfType(Of IDisposable).ToList.ForEach(Sub(x) x.Dispose())
            _items = Nothing
        End If

        MyBase.OnDispose()
    End Sub

    Protected Sub UpdateFilter()
        ' IsFiltered receives the filter lower-cased; GetSubFilteredItems then gets the matches
        ' with isFiltering True, or every item with False.
        If String.IsNullOrEmpty(_searchFilter) Then
            ' No filter specified
            _filteredItems = GetSubFilteredItems(_items, False).ToArray
        Else
            ' Apply filter
            _filteredItems = GetSubFilteredItems(_items.Where(Function(x) IsFiltered(x, _searchFilter.ToLower)).ToArray, True).ToArray
        End If

        ' Check if selected item is still visible
        If SelectedItem Is Nothing OrElse Not Items.Contains(SelectedItem) Then SelectedItem = Items.FirstOrDefault
        ' Items is announced only after the selection has been moved to an item of the new list or
        ' to Nothing.
        OnPropertyChanged(NameOf(Items))
    End Sub

    Protected MustOverride Function IsFiltered(ByVal item As TSummary, ByVal searchFilter As String) As Boolean

    ''' <summary>
    ''' Hook for a second filtering pass; the default returns its input unchanged.
    ''' </summary>
    Protected Overridable Function GetSubFilteredItems(ByVal items As IEnumerable(Of TSummary), ByVal isFiltering As Boolean) As IEnumerable(Of TSummary)
        Return items
    End Function
End Class

Public MustInherit Class FilteredCollectionViewModelBase(Of TSummary, TDetail As ViewModelBase)
    Inherits FilteredCollectionViewModelBase(Of TSummary)

    Private _selectedDetail As TDetail

    Protected Sub New()
    End Sub

    Public Overrides Property SelectedItem As TSummary
        Get
            Return MyBase.SelectedItem
        End Get
        Set(ByVal value As TSummary)
            If Object.ReferenceEquals(value, MyBase.SelectedItem) Then Return

            ' Clearing the selection also clears the previous detail, which the SelectedDetail
            ' setter disposes.
            If value Is Nothing Then
                Me.SelectedDetail = Nothing
            Else
                ' Get a new instance of detail view model and display its data
                Me.SelectedDetail = CreateDetail(value)
            End If

            OnPropertyChanged()
            ' The base setter stores the value and raises SelectedItem again, after SelectedDetail
            ' already holds the matching detail.
            MyBase.SelectedItem = value
        End Set
    End Property

    Protected MustOverride Function CreateDetail(ByVal item As TSummary) As TDetail

    Public Property SelectedDetail As TDetail
        Get
            Return _selectedDetail
        End Get
        Set(ByVal value As TDetail)
            ' Without this guard, setting the same detail again would dispose the instance still
            ' in use.
            If Object.ReferenceEquals(_selectedDetail, value) Then Return

            ' Dispose previous detail
            If _selectedDetail IsNot Nothing Then DisposeDetail(_selectedDetail)

            _selectedDetail = value
            OnPropertyChanged()
        End Set
    End Property

    Protected Overridable Sub DisposeDetail(ByVal detail As TDetail)
        Dim x = TryCast(detail, IDisposable)
        If x Is Nothing Then Return

        x.Dispose()
    End Sub

    Protected Overrides Sub OnDispose()
        ' Dispose current detail view model
        If _selectedDetail IsNot Nothing Then
            ' The detail is disposed before the base class disposes the item list.
            DisposeDetail(_selectedDetail)
            _selectedDetail = Nothing
        End If

        MyBase.OnDispose()
    End Sub

End Class
