Imports System.Windows.Controls

Namespace Textures
Public Class InstanceDetailView
    Inherits UserControl
    Public Sub New()
        ' Loads the paired XAML, so named elements exist only after this runs.
        Me.InitializeComponent()
    End Sub

End Class
End Namespace
