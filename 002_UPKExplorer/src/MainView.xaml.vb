' Top-level window whose constructor does nothing but load its layout from the paired XAML markup.
Imports System.Windows
Imports System.Windows.Controls

Partial Public Class MainView
    Inherits Window

    Public Sub New()
        InitializeComponent()
    End Sub

End Class
