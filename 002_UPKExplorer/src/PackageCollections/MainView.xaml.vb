Namespace PackageCollections
    ''' <summary>
    ''' Interaction logic for MainView.xaml
    ''' </summary>
    Public Partial Class MainView
        ''' <summary>
        ''' Code-behind only loads the XAML; the logic lives in the view model.
        ''' </summary>
        Public Sub New()
            InitializeComponent()
        End Sub
    End Class
End Namespace
