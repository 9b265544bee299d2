' Notification dialog that shows a package name and, when closed, runs the base close logic and
' then a callback supplied by the opener.
Imports EVBENIA.Presentation.Dialogs

Namespace Dialogs
Public Class SaveCopyNotificationView
End Class

Public Class SaveCopyNotificationViewModel
    Inherits DialogViewModelBase

    Private _FileName As String
    Private ReadOnly _closeAction As Action

    Public Sub New(ByVal packageName As String, ByVal closeAction As Action)
        MyBase.New(False)
        _FileName = packageName
        _closeAction = closeAction
    End Sub

    Public ReadOnly Property FileName() As String
        Get
            Return _FileName
        End Get
    End Property

    Protected Overrides Sub Close()
        MyBase.Close()
        ' Invoked after MyBase.Close, so the callback runs once the base close logic has finished.
        _closeAction.Invoke()
    End Sub
End Class
End Namespace
