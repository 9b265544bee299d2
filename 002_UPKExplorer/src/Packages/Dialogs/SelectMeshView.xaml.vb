Namespace Packages.Dialogs
    ''' <summary>
    ''' Interaction logic for SelectMeshView.xaml
    ''' </summary>
    Partial Public Class SelectMeshView
    End Class
End Namespace
