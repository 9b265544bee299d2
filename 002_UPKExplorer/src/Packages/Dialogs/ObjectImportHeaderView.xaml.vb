Namespace Packages.Dialogs
    ''' <summary>
    ''' Interaction logic for ObjectImportHeaderView.xaml
    ''' </summary>
    Partial Public Class ObjectImportHeaderView
    End Class
End Namespace
