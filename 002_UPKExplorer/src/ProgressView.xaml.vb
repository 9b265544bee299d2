' Shows and controls the application's busy state. The view model registers itself with the
' service locator as the IBusynessService, so other code reports work through SetBusyness,
' SetProgress and SetIdleness. A non-null BusyVM means busy, and replacing it disposes the
' previous one. Cancelling only sets a flag on the shared ProcessingToken, which running work
' reads through IsCancelling, and SetIdleness clears that flag again.
Imports System.Windows.Input
Imports UPK.Explorer.Services
Imports UPK.Explorer.Utils
Imports EVBENIA.Presentation

Partial Public Class ProgressView

End Class

Public Class ProgressViewModel
    Inherits ViewModelBase
    Implements IBusynessService

    Private ReadOnly _token As New ProcessingToken

    Public Sub New()
        ServiceLocator.Instance.RegisterService(Of IBusynessService)(Me)

        _CancelCommand = New RelayCommand(AddressOf CancelCommandExecute, AddressOf CancelCommandCanExecute)

        AddHandler _token.CountUpdated, AddressOf OnTokenCountUpdated
    End Sub

#Region "Databinding friendly members"

    Public ReadOnly Property CancelCommand As ICommand

    Private _busyVM As BusyViewModel

    Public Property BusyVM As BusyViewModel
        Get
            Return _busyVM
        End Get
        Private Set(value As BusyViewModel)
            ' Each new busy message replaces and disposes the previous one; IsBusy is announced
            ' too because it is derived from this field.
            If Not _busyVM Is value Then
                _busyVM?.Dispose()

                _busyVM = value
                OnPropertyChanged()
                OnPropertyChanged(NameOf(IsBusy))
            End If
        End Set
    End Property

    Public ReadOnly Property IsBusy As Boolean Implements IBusynessService.IsBusy
        Get
            Return Not _busyVM Is Nothing
        End Get
    End Property

    Public ReadOnly Property IsCancelling As Boolean Implements IBusynessService.IsCancelling
        Get
            Return _token.IsCancelling
        End Get
    End Property

#End Region


    Public Sub SetBusyness(message As String) Implements IBusynessService.SetBusyness
        BusyVM = New BusyViewModel(message)
    End Sub

    Public Sub SetBusyness(message As String, count As Integer) Implements IBusynessService.SetBusyness
        BusyVM = New BusyViewModel(message, count)
    End Sub

    Public Sub SetIdleness() Implements IBusynessService.SetIdleness
        BusyVM = Nothing

        _token.IsCancelling = False
        ' Makes WPF re-query CanExecute, so the cancel command's enabled state is refreshed now
        ' that nothing is busy.
        CommandManager.InvalidateRequerySuggested()
    End Sub

    Private _processedTextCount As Integer

    Private _processedImageCount As Integer

    Public Sub SetProgress(value As Integer, Optional name As String = Nothing) Implements IBusynessService.SetProgress
        BusyVM?.SetProgress(value, name)
    End Sub

    Protected Overrides Sub OnDispose()
        If Not _token Is Nothing Then
            RemoveHandler _token.CountUpdated, AddressOf OnTokenCountUpdated
        End If

        _busyVM?.Dispose()

        MyBase.OnDispose()
    End Sub

#Region "Command delegates"

    Private Function CancelCommandCanExecute() As Boolean
        ' Cancel is offered only while busy and not already cancelling, so pressing it once
        ' disables it until SetIdleness.
        Return Not _busyVM Is Nothing AndAlso Not _token Is Nothing AndAlso Not _token.IsCancelling
    End Function

    Private Sub CancelCommandExecute()
        _token.IsCancelling = True
    End Sub

#End Region

    ''' <summary>
    ''' Forwards the token's count to the current busy view as progress; nothing happens while idle.
    ''' </summary>
    Private Sub OnTokenCountUpdated(sender As Object, e As EventArgs)
        BusyVM?.SetProgress(_processedImageCount + _token.Count, _processedTextCount)
    End Sub

End Class
