Namespace Packages.Dialogs.ImportObjects
    Partial Public Class NameView
        ''' <summary>
        ''' Keeps the XAML-generated initialization as the first construction step.
        ''' </summary>
        Public Sub New()

            ' This call is required by the designer.
            InitializeComponent()

            ' Add any initialization after the InitializeComponent() call.

        End Sub
    End Class

End Namespace
