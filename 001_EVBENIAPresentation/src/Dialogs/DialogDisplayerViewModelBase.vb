Namespace Dialogs
''' <summary>
''' Shows child dialogs through the bindable Dialog property (the view puts a ContentControl on
''' it). A dialog shown while another is open replaces it until it closes.
''' </summary>
Public MustInherit Class DialogDisplayerViewModelBase
    Inherits DialogViewModelBase

    Private _dialog As DialogViewModelBase

    Protected Sub New(ByVal isEmbedded As Boolean)
        MyBase.New(isEmbedded)
    End Sub

    Public ReadOnly Property Dialog As DialogViewModelBase
        Get
            Return _dialog
        End Get
    End Property

    Private Sub SetDialog(ByVal value As DialogViewModelBase)
        _dialog = value
        OnPropertyChanged(NameOf(Dialog))
    End Sub

    ''' <summary>
    ''' The result is False when a cancellable dialog was cancelled, True otherwise. The child is
    ''' not disposed, since callers read its values after the await.
    ''' </summary>
    Public Overrides Function ShowDialogAsync(ByVal vm As DialogViewModelBase) As Task(Of Boolean)
        Dim taskCompletionSource = New TaskCompletionSource(Of Boolean)()
        Dim previous = _dialog
        Dim handler As EventHandler = Nothing

        handler = Sub(sender, eventArgs)
                      RemoveHandler vm.Closed, handler
                      SetDialog(previous)
                      Dim cancellable = TryCast(vm, CancellableDialogViewModelBase)
                      taskCompletionSource.SetResult(cancellable Is Nothing OrElse Not cancellable.IsCancelled)
                  End Sub
        AddHandler vm.Closed, handler

        vm.Displayer = Me
        SetDialog(vm)

        Return taskCompletionSource.Task
    End Function
End Class
End Namespace
