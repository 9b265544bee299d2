' Code-behind for the XAML view; the constructor only loads its markup.
Namespace Packages.Objects.Properties.Arrays
Public Partial Class ArrayPropertyView

    Sub New()

        InitializeComponent()

    End Sub

End Class
End Namespace
