' Code-behind for the main package view; it only loads the XAML markup.
Namespace Packages
Partial Public Class MainView

    Public Sub New()
        InitializeComponent()
    End Sub

End Class
End Namespace
