' Code-behind for the main header view; it only loads the XAML markup.
Namespace Packages
Partial Public Class MainHeaderView

    Public Sub New()
        InitializeComponent()
    End Sub

End Class
End Namespace
