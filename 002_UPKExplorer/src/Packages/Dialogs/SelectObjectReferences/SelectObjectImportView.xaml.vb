' Code-behind for the import list view: whenever the grid's selection changes to a non-null row,
' that row is scrolled into view so it is visible.
Imports System.Windows.Controls

Namespace Packages.Dialogs.SelectObjectReferences
    Partial Public Class SelectObjectImportView
        Inherits UserControl

        Public Sub New()
            InitializeComponent()
        End Sub

        Private Sub _dataGrid_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
            If _dataGrid?.SelectedItem IsNot Nothing Then
                _dataGrid.ScrollIntoView(_dataGrid.SelectedItem)
            End If
        End Sub
    End Class
End Namespace
