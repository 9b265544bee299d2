' Contract for showing a dialog view model asynchronously and returning a Boolean result.
Imports System.Threading.Tasks

Namespace Dialogs
Public Interface IDialogDisplayer
    Function ShowDialogAsync(vm As DialogViewModelBase) As Task(Of Boolean)
End Interface
End Namespace
