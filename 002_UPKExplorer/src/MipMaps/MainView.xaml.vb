Namespace MipMaps
    Public Class MainView

        ''' <summary>
        ''' InitializeComponent loads the XAML, so it must run before named elements are used.
        ''' </summary>
        Public Sub New()

            ' This call is required by the designer.
            InitializeComponent()

        End Sub

    End Class
End Namespace
