' Code-behind for the mesh view; the constructor only loads the XAML-defined content.
Imports System.Windows.Controls

Namespace Meshes

  Public Class MainView
    Inherits UserControl

    Public Sub New()
      InitializeComponent()
    End Sub

  End Class

End Namespace
