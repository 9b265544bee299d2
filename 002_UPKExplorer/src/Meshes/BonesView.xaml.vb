' Code-behind for a user control; the constructor only loads its XAML content.
Imports System.Windows.Controls

Namespace Meshes
    Partial Public Class BonesView
        Inherits UserControl

        Public Sub New()
            Me.InitializeComponent()
        End Sub

    End Class
End Namespace
