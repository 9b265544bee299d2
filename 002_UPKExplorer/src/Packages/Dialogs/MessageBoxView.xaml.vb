Namespace Packages.Dialogs
    ''' <summary>
    ''' Interaction logic for MessageBoxView.xaml
    ''' </summary>
    Partial Public Class MessageBoxView
    End Class
End Namespace
