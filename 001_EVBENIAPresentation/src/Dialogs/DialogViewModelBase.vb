Namespace Dialogs
''' <summary>
''' Base of every content and dialog view model: it closes itself by raising Closed, and shows
''' child dialogs through the displayer that shows it.
''' </summary>
Public MustInherit Class DialogViewModelBase
    Inherits ViewModelBase
    Implements IDialogDisplayer

    Private ReadOnly _closeCommand As ICommand

    ''' <summary>
    ''' Set by DialogDisplayerViewModelBase when it shows this dialog, so that a dialog can show its
    ''' own child dialogs in the same place.
    ''' </summary>
    Friend Displayer As IDialogDisplayer

    ''' <summary>
    ''' isEmbedded is True only for the property panel and the property detail popups it shows,
    ''' which live inside an object's detail rather than in the main window; nothing reads it.
    ''' </summary>
    Protected Sub New(ByVal isEmbedded As Boolean)
        ' AddressOf an Overridable member, so an override of Close runs.
        _closeCommand = New RelayCommand(AddressOf Close)
    End Sub

    Public Event Closed As EventHandler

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
