Imports System.Windows.Controls
Namespace Packages.Objects.Properties
''' <summary>
''' Interaction logic for PropertyDetailTitleBar.xaml
''' </summary>
Partial Public Class PropertyDetailTitleBar
    Inherits UserControl

    ''' <summary>
    ''' InitializeComponent loads the XAML, which holds only an empty Grid.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

End Class
End Namespace
