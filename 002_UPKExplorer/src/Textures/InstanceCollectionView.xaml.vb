' Code-behind for a WPF user control; its constructor only loads the control's XAML.
Imports System.Windows.Controls

Namespace Textures
Partial Public Class InstanceCollectionView
    Inherits UserControl
    Public Sub New()
        Me.InitializeComponent()
    End Sub

End Class
End Namespace
