' Generic form of the asynchronous command: the command parameter goes to both the execute
' delegate and the optional predicate, converted from Object to T at each call.
Imports System.Threading.Tasks
Imports System.Windows.Input

Public Class AsyncRelayCommand(Of T)
    Implements IAsyncCommand

    Private ReadOnly _asyncExecute As Func(Of T, Task)
    Private ReadOnly _canExecute As Func(Of T, Boolean)

    Public Sub New(ByVal execute As Func(Of T, Task))
        _asyncExecute = execute
    End Sub

    Public Sub New(ByVal asyncExecute As Func(Of T, Task), ByVal canExecute As Func(Of T, Boolean))
        _asyncExecute = asyncExecute
        _canExecute = canExecute
    End Sub

    ''' <summary>
    ''' Subscriptions go to CommandManager.RequerySuggested only when a predicate was given; raising
    ''' the event asks WPF to requery every command.
    ''' </summary>
    Public Custom Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged
        AddHandler(ByVal value As EventHandler)
            If _canExecute IsNot Nothing Then AddHandler CommandManager.RequerySuggested, value
        End AddHandler

        RemoveHandler(ByVal value As EventHandler)
            If _canExecute IsNot Nothing Then RemoveHandler CommandManager.RequerySuggested, value
        End RemoveHandler

        RaiseEvent(ByVal sender As Object, ByVal e As EventArgs)
            CommandManager.InvalidateRequerySuggested()
        End RaiseEvent
    End Event

    ''' <summary>
    ''' Returns to the caller at the first incomplete await inside ExecuteAsync.
    ''' </summary>
    Public Async Sub Execute(ByVal parameter As Object) Implements ICommand.Execute
        Await ExecuteAsync(parameter)
    End Sub

    Public Function CanExecute(ByVal parameter As Object) As Boolean Implements ICommand.CanExecute
        ' With no predicate the command is always enabled, whatever the parameter.
        Return _canExecute Is Nothing OrElse _canExecute(parameter)
    End Function

    Protected Overridable Async Function ExecuteAsync(parameter As Object) As Task Implements IAsyncCommand.ExecuteAsync
        Await _asyncExecute(parameter)
    End Function
End Class
