' Synchronous WPF commands built from delegates. Execute runs the action, CanExecute consults an
' optional predicate, and CanExecuteChanged is routed through CommandManager so WPF requeries
' enablement on its own schedule. The generic form passes the command parameter, converted to T,
' to both delegates.
Imports System.Windows.Input

Public Class RelayCommand
    Implements ICommand

    Private ReadOnly _execute As Action
    Private ReadOnly _canExecute As Func(Of Boolean)

    Public Sub New(ByVal execute As Action)
        ' A missing action is rejected here, so it fails at construction instead of on first
        ' execution.
        If execute Is Nothing Then Throw New ArgumentNullException(NameOf(execute))

        _execute = execute
    End Sub

    Public Sub New(ByVal execute As Action, ByVal canExecute As Func(Of Boolean))
        If execute Is Nothing Then Throw New ArgumentNullException(NameOf(execute))

        _execute = execute
        _canExecute = canExecute
    End Sub

    ''' <summary>
    ''' The command parameter is ignored, because the action takes no arguments.
    ''' </summary>
    Public Sub Execute(ByVal parameter As Object) Implements ICommand.Execute
        _execute()
    End Sub

    Public Custom Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged
        AddHandler(ByVal value As EventHandler)
            ' Forwarded only when a predicate exists; a command without one is always enabled, so
            ' listeners would never learn anything.
            If _canExecute IsNot Nothing Then AddHandler CommandManager.RequerySuggested, value
        End AddHandler

        RemoveHandler(ByVal value As EventHandler)
            If _canExecute IsNot Nothing Then RemoveHandler CommandManager.RequerySuggested, value
        End RemoveHandler

        RaiseEvent(ByVal sender As Object, ByVal e As EventArgs)
            ' Raising the event requeries every command in the application, not only this one.
            CommandManager.InvalidateRequerySuggested()
        End RaiseEvent
    End Event

    Public Function CanExecute(ByVal parameter As Object) As Boolean Implements ICommand.CanExecute
        Return _canExecute Is Nothing OrElse _canExecute()
    End Function
End Class

Public Class RelayCommand(Of T)
    Implements ICommand

    Private ReadOnly _execute As Action(Of T)
    Private ReadOnly _canExecute As Func(Of T, Boolean)

    Public Sub New(ByVal execute As Action(Of T))
        If execute Is Nothing Then Throw New ArgumentNullException(NameOf(execute))

        _execute = execute
    End Sub

    Public Sub New(ByVal execute As Action(Of T), ByVal canExecute As Func(Of T, Boolean))
        If execute Is Nothing Then Throw New ArgumentNullException(NameOf(execute))

        _execute = execute
        _canExecute = canExecute
    End Sub

    Public Sub Execute(ByVal parameter As Object) Implements ICommand.Execute
        ' The Object parameter is converted to T when the delegate is invoked.
        _execute(parameter)
    End Sub

    Public Custom Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged
        AddHandler(ByVal value As EventHandler)
            ' Same rule as the non-generic command: with no predicate there is no subscription.
            If _canExecute IsNot Nothing Then AddHandler CommandManager.RequerySuggested, value
        End AddHandler

        RemoveHandler(ByVal value As EventHandler)
            If _canExecute IsNot Nothing Then RemoveHandler CommandManager.RequerySuggested, value
        End RemoveHandler

        RaiseEvent(ByVal sender As Object, ByVal e As EventArgs)
            CommandManager.InvalidateRequerySuggested()
        End RaiseEvent
    End Event

    Public Function CanExecute(ByVal parameter As Object) As Boolean Implements ICommand.CanExecute
        ' A null predicate means the command is enabled for every parameter value.
        Return _canExecute Is Nothing OrElse _canExecute(parameter)
    End Function
End Class
