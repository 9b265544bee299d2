' Scrolls the data grid to its selected row each time the selection changes; a cleared selection
' or a missing grid does nothing.
Imports System.Windows
Imports System.Windows.Controls

Namespace Packages.Dialogs.SelectNames
    ''' <summary>
    ''' Interaction logic for MainView.xaml
    ''' </summary>
    Partial Public Class MainView
        Private Sub _datagrid_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
            If _datagrid?.SelectedItem IsNot Nothing Then
                _datagrid.ScrollIntoView(_datagrid.SelectedItem)
            End If
        End Sub
    End Class
End Namespace
