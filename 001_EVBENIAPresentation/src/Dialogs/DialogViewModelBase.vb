Namespace Dialogs
''' <summary>
''' Base of every content and dialog view model: it closes itself by raising Closed, and shows
''' child dialogs through the displayer that shows it.
''' </summary>
Public MustInherit Class DialogViewModelBase
    Inherits ViewModelBase
    Implements IDialogDisplayer

    Private ReadOnly _isEmbedded As Boolean
    Private ReadOnly _closeCommand As ICommand

    ''' <summary>
    ''' Set by DialogDisplayerViewModelBase when it shows this dialog, so that a dialog can show its
    ''' own child dialogs in the same place.
    ''' </summary>
    Friend Displayer As IDialogDisplayer

    ''' <summary>
    ''' True is passed only by the property panel and the property detail popups it shows, which
    ''' live inside an object's detail rather than in the main window.
    ''' </summary>
    Protected Sub New(ByVal isEmbedded As Boolean)
        _isEmbedded = isEmbedded
        ' AddressOf an Overridable member, so an override of Close runs.
        _closeCommand = New RelayCommand(AddressOf Close)
    End Sub

    Public Event Closed As EventHandler

    Public ReadOnly Property IsEmbedded As Boolean
        Get
            Return _isEmbedded
        End Get
    End Property

    ''' <summary>
    ''' Lets a view close the dialog (e.g. an OK button on a notification or an error list).
    ''' </summary>
    Public ReadOnly Property CloseCommand As ICommand
        Get
            Return _closeCommand
        End Get
    End Property

    Protected Overridable Sub Close()
        RaiseEvent Closed(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Hands the child to the displayer that shows this dialog; the task completes when the child
    ''' closes.
    ''' </summary>
    Public Overridable Function ShowDialogAsync(ByVal vm As DialogViewModelBase) As Task(Of Boolean) Implements IDialogDisplayer.ShowDialogAsync
        Return Displayer.ShowDialogAsync(vm)
    End Function
End Class
End Namespace
