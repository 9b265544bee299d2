Imports System.Windows.Controls

Namespace Meshes
    ''' <summary>
    ''' Interaction logic for LODUVIndexView.xaml
    ''' </summary>
    Partial Public Class LODUVIndexView
        Inherits UserControl

        ''' <summary>
        ''' This code-behind only loads the XAML.
        ''' </summary>
        Public Sub New()
            InitializeComponent()
        End Sub
    End Class
End Namespace
