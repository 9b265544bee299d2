' User control whose constructor does nothing but load its layout from the paired XAML markup.
Imports System.Windows
Imports System.Windows.Controls

Namespace Images
Partial Public Class MainView
    Inherits UserControl

    Public Sub New()
        InitializeComponent()
    End Sub

End Class
End Namespace
