Namespace Packages.Dialogs.SelectImportProperties
    ''' <summary>
    ''' Interaction logic for PropertyImportView.xaml
    ''' </summary>
    Partial Public Class PropertyImportView
    End Class
End Namespace
