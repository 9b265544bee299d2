' Builds view models for an array property. The generic class wraps each element in a
' NamedEditableValueViewModel named "Tag[i]" and uses the caller's itemFactory to create the
' element's editor. It listens to every item's PropertyChanged, so the array's IsDirty becomes
' true when any item is dirty and its SizeDiff is the sum of the items'. Saving writes every item
' first and then asks the adapter to update its size. The abstract base keeps the count, the total
' row count and the items, and uses the row count to choose between showing items inline and
' collapsing them to a single row.
Imports System.ComponentModel
Imports System.Windows.Input
Imports EVBENIA.Presentation
Imports EVBENIA.Presentation.Dialogs
Imports UPK.Utils
Imports UPK.Utils.Adapters
Imports UPK.Utils.Adapters.Objects.Properties

Namespace Packages.Objects.Properties.Arrays
Public Class ArrayPropertyViewModel(Of TItem As FileDataBase)
    Inherits ArrayPropertyViewModel

    Private ReadOnly _array As FObjectArrayPropertyAdapterBase(Of TItem)
    Private ReadOnly _propertyDisplayer As IDialogDisplayer
    Private _ShowItemsCommand As ICommand

    Sub New(value As FObjectArrayPropertyAdapterBase(Of TItem),
            parent As IPropertyInfo,
            itemFactory As Func(Of TItem, IPropertyInfo, EditableObjectDataViewModelBase),
            propertyDisplayer As IDialogDisplayer)

        ' The adapter's IsStructure flag is handed to the base, which later uses it for the
        ' flat-list limit in the detail dialog.
        MyBase.New(value, parent, value.IsStructure)

        _array = value
        ' Count comes from the adapter's Count, while the rows are built from its Items list.
        _count = value.Count

        Dim rows As New List(Of NamedEditableValueViewModel)

        For i = 0 To value.Items.Count - 1

            Dim item = value.Items(i)
            ' For example, the third element of a property tagged "Scores" becomes "Scores[2]".
            ' The same name goes into the element's PropertyInfo, together with the item type name
            ' and the parent.
            Dim itemName = $"{TagName}[{i}]"
            Dim itemVm = New NamedEditableValueViewModel(itemName, itemFactory(item, New PropertyInfo(itemName, value.ItemTypeName, parent)), True)

            ' This subscription lets the array's IsDirty and SizeDiff follow edits to single
            ' items; OnDispose removes it.
            AddHandler itemVm.PropertyChanged, AddressOf OnItemPropertyChanged

            rows.Add(itemVm)

        Next

        _items = rows.ToArray()

        ' Item row counts are summed, and an empty array counts as one row. For example, 3 items
        ' of 2 rows give 6, which fits inline; 6 such items give 12, which collapses.
        If (rows.Any()) Then
            _rowCount = rows.Sum(Function(x) x.RowCount)
        Else
            _rowCount = 1
        End If

        _propertyDisplayer = propertyDisplayer
        _ShowItemsCommand = New AsyncRelayCommand(AddressOf ShowItemsCommandExecuteAsync)

    End Sub

    Public ReadOnly Property ItemTypeName As String
        Get
            ' Without an item type name the label falls back to "items"; otherwise the name is
            ' lowercased and an "s" is appended, so "Int" becomes "ints".
            If (String.IsNullOrEmpty(_array.ItemTypeName)) Then
                Return "items"
            Else
                Return $"{_array.ItemTypeName.ToLower()}s"
            End If
        End Get
    End Property

    Public ReadOnly Property ShowItemsCommand As ICommand
        Get
            Return _ShowItemsCommand
        End Get
    End Property

    Public Overrides ReadOnly Property ShowName As Boolean
        Get
            ' The name is shown only for an empty array.
            Return (Count = 0)
        End Get
    End Property

    Protected Overrides Sub OnSave()

        If (Items Is Nothing) Then
            Return
        End If

        ' All items are saved before UpdateSize runs with the package profile.
        Items.ToList().ForEach(Sub(x) x.Save())

        _array.UpdateSize(_array.Package.Profile)

    End Sub

    Protected Overrides Sub OnDispose()

        If (Items IsNot Nothing) Then
            Items.ToList().ForEach(Sub(x)
                                       RemoveHandler x.PropertyChanged, AddressOf OnItemPropertyChanged
                                       x.Dispose()
                                   End Sub)
        End If

        MyBase.OnDispose()

    End Sub

    Private Sub OnItemPropertyChanged(sender As Object, e As PropertyChangedEventArgs)

        If (e.PropertyName = NameOf(NamedEditableValueViewModel.IsDirty)) Then

            ' Dirtiness is recomputed over all items instead of copied from the sender, so one
            ' item turning clean does not hide another dirty one.
            IsDirty = Items.Any(Function(x) x.IsDirty)

        ElseIf (e.PropertyName = NameOf(NamedEditableValueViewModel.SizeDiff)) Then

            ' The sum is recomputed over all items, so items with +4 and -2 give +2.
            SizeDiff = Items.Sum(Function(x) x.SizeDiff)

        End If

    End Sub

    Private Async Function ShowItemsCommandExecuteAsync() As Task

        Await _propertyDisplayer.ShowDialogAsync(New ArrayPropertyDetailViewModel(Me))

    End Function

End Class


''' <summary>
''' Shared state for array views: _count, _rowCount and _items are set by the derived constructor,
''' and the display properties below read them.
''' </summary>
Public MustInherit Class ArrayPropertyViewModel
    Inherits PropertyViewModelBase

    Protected _count As Integer
    Protected _rowCount As Integer
    Protected _items As IEnumerable(Of NamedEditableValueViewModel)
    Private ReadOnly _isStructure As Boolean

    Sub New(value As FObjectPropertyAdapterBase, parent As IPropertyInfo, isStructure As Boolean)

        MyBase.New(value, parent)

        _isStructure = isStructure

    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return _count
        End Get
    End Property

    Public ReadOnly Property CanShowItems As Boolean
        Get
            ' A total of 0 rows, or more than MaxDisplaySimpleArrayCount (10), hides the inline
            ' items; for example 12 rows gives False.
            If (_rowCount = 0) Then
                Return False
            ElseIf (_rowCount <= PropertiesConstants.MaxDisplaySimpleArrayCount) Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Public ReadOnly Property ExpandedRowCount As Integer
        Get
            Return _rowCount
        End Get
    End Property

    Public Overrides ReadOnly Property RowCount As Integer
        Get
            ' Above 10 rows the array takes a single row in the parent layout, while
            ' ExpandedRowCount still reports the full total.
            If (_rowCount > PropertiesConstants.MaxDisplaySimpleArrayCount) Then
                Return 1
            End If

            Return _rowCount
        End Get
    End Property

    Public ReadOnly Property IsStructure As Boolean
        Get
            Return _isStructure
        End Get
    End Property

    Public ReadOnly Property Items As IEnumerable(Of NamedEditableValueViewModel)
        Get
            Return _items
        End Get
    End Property

End Class
End Namespace
