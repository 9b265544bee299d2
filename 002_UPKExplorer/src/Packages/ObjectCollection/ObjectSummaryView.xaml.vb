' Code-behind that builds the object summary view's XAML components.
Namespace Packages.ObjectCollection
    Public Class ObjectSummaryView
        Public Sub New()
            InitializeComponent()
        End Sub
    End Class
End Namespace
