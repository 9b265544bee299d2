' Wraps an asynchronous delegate as a WPF command. Execute starts the task through ExecuteAsync,
' while CanExecute and CanExecuteChanged depend on the optional predicate and on CommandManager
' requery.
Imports System.Threading.Tasks
Imports System.Windows.Input

Public Class AsyncRelayCommand
    Implements IAsyncCommand

    Private ReadOnly _asyncExecute As Func(Of Task)
    Private ReadOnly _canExecute As Func(Of Boolean)

    Public Sub New(ByVal execute As Func(Of Task))
        _asyncExecute = execute
    End Sub

    Public Sub New(ByVal asyncExecute As Func(Of Task), ByVal canExecute As Func(Of Boolean))
        _asyncExecute = asyncExecute
        _canExecute = canExecute
    End Sub

    ''' <summary>
    ''' Handlers are forwarded to CommandManager.RequerySuggested only when a predicate exists;
    ''' without one the result never changes, so subscriptions are dropped.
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
    ''' Async Sub, so the caller gets control back at the first incomplete await; the parameter is
    ''' passed on, but ExecuteAsync ignores it.
    ''' </summary>
    Public Async Sub Execute(ByVal parameter As Object) Implements ICommand.Execute
        Await ExecuteAsync(parameter)
    End Sub

    Public Function CanExecute(ByVal parameter As Object) As Boolean Implements ICommand.CanExecute
        Return _canExecute Is Nothing OrElse _canExecute()
    End Function

    Protected Overridable Async Function ExecuteAsync(parameter As Object) As Task Implements IAsyncCommand.ExecuteAsync
        Await _asyncExecute()
    End Function
End Class
