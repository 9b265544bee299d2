' Carries a title and message for a cancellable dialog; both are set once and raise no change
' notifications.
Imports EVBENIA.Presentation.Dialogs

Namespace Packages.Dialogs
    Public Class MessageBoxViewModel
        Inherits CancellableDialogViewModelBase

        Public Sub New(title As String, message As String)
            Me.Title = title
            Me.Message = message
        End Sub


        Public Property Title As String

        Public Property Message As String
    End Class
End Namespace
