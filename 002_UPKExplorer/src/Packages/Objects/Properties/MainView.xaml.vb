' Code-behind for the XAML view; the constructor only loads its markup.
Namespace Packages.Objects.Properties
Public Partial Class MainView

    Sub New()

        InitializeComponent()

    End Sub

End Class
End Namespace
