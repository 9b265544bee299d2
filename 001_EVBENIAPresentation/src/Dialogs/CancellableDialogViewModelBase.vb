Namespace Dialogs
''' <summary>
''' Dialog closed either by OpenCommand (confirm) or by CancelCommand; callers read IsCancelled
''' after the dialog has closed.
''' </summary>
Public MustInherit Class CancellableDialogViewModelBase
    Inherits DialogViewModelBase

    ' Starts True, so a dialog closed any other way than by OpenCommand counts as cancelled.
    Private _isCancelled As Boolean = True
    Private ReadOnly _openCommand As ICommand
    Private ReadOnly _cancelCommand As ICommand

    Protected Sub New()
        MyBase.New(False)
        _openCommand = New RelayCommand(AddressOf OpenCommandExecute, AddressOf OpenCommandCanExecute)
        _cancelCommand = New RelayCommand(AddressOf CancelCommandExecute)
    End Sub

    Public ReadOnly Property IsCancelled As Boolean
        Get
            Return _isCancelled
        End Get
    End Property

    Public ReadOnly Property OpenCommand As ICommand
        Get
            Return _openCommand
        End Get
    End Property

    Public ReadOnly Property CancelCommand As ICommand
        Get
            Return _cancelCommand
        End Get
    End Property

    Protected Overridable Function OpenCommandCanExecute() As Boolean
        Return True
    End Function

    Protected Overridable Sub OpenCommandExecute()
        _isCancelled = False
        Close()
    End Sub

    Private Sub CancelCommandExecute()
        _isCancelled = True
        Close()
    End Sub
End Class
End Namespace
