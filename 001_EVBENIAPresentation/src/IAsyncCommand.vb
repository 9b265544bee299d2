Imports System.Threading.Tasks
Imports System.Windows.Input

''' <summary>
''' Adds an awaitable entry point beside ICommand.Execute, which cannot be awaited.
''' </summary>
Public Interface IAsyncCommand
    Inherits ICommand

    Function ExecuteAsync(parameter As Object) As Task
End Interface
