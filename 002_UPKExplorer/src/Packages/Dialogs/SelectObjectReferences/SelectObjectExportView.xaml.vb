' Code-behind for the export list view: whenever the grid's selection changes to a non-null row,
' that row is scrolled into view so it is visible.
Imports System.Windows.Controls

Namespace Packages.Dialogs.SelectObjectReferences
    Partial Public Class SelectObjectExportView
        Inherits UserControl

        Public Sub New()
            InitializeComponent()
        End Sub

        Private Sub DataGrid_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
            If _datagrid?.SelectedItem IsNot Nothing Then
                _datagrid.ScrollIntoView(_datagrid.SelectedItem)
            End If
        End Sub
    End Class
End Namespace
