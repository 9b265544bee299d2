' Creates the view and loads its XAML-defined content.
Namespace Packages.Dialogs
    Partial Public Class SelectSkeletonImportView
        Public Sub New()
            InitializeComponent()
        End Sub
    End Class
End Namespace
