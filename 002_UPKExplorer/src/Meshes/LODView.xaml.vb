Imports System.Windows.Controls

Namespace Meshes
    ''' <summary>
    ''' Interaction logic for LODView.xaml
    ''' </summary>
    Partial Public Class LODView
        Inherits UserControl

        ''' <summary>
        ''' This code-behind only loads the XAML.
        ''' </summary>
        Public Sub New()
            InitializeComponent()
        End Sub
    End Class
End Namespace
