Namespace Packages.Dialogs.SelectImportProperties
    ''' <summary>
    ''' Interaction logic for MainView.xaml
    ''' </summary>
    Partial Public Class MainView
    End Class
End Namespace
