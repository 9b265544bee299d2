''' <summary>
''' Row-virtualised table of a list view model: rows come from the DataContext's Items, one
''' column per public property of the row view model, and the selection is bound to SelectedItem.
''' </summary>
Public Class VirtualTableView
    Inherits DataGrid

    Public Sub New()
        AutoGenerateColumns = True
        SetBinding(ItemsSourceProperty, New Binding("Items"))
        SetBinding(SelectedItemProperty, New Binding("SelectedItem") With {.Mode = BindingMode.TwoWay})
    End Sub
End Class
