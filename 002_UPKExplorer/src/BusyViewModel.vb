' Holds progress state for a busy display and raises change notifications for binding. The
' message-only constructor gives an indeterminate state with a fixed message, while the
' total-taking one starts determinate progress at zero. Each SetProgress call rebuilds Message as
' value/total, prefixed by the starting message while no progress name is set.
Imports EVBENIA.Presentation

Public Class BusyViewModel
    Inherits ViewModelBase

    Private ReadOnly _originalMessage As String
    Private ReadOnly _isIndeterminate As Boolean
    Private ReadOnly _total As Integer
    Private ReadOnly _textTotal As Integer
    Private _value As Integer
    Private _message As String
    Private _progressName As String

    Public Sub New(ByVal message As String)
        _message = message
        _isIndeterminate = True
    End Sub

    Public Sub New(ByVal message As String, ByVal total As Integer)
        MyClass.New(message, total, total)
    End Sub

    Private Sub New(ByVal message As String, ByVal total As Integer, ByVal textTotal As Integer)
        _originalMessage = message
        _total = total
        _textTotal = textTotal
        ' CType fixes the second argument as String, which selects the overload that also resets
        ' ProgressName.
        SetProgress(0, CType(Nothing, String))
    End Sub

    Public ReadOnly Property Message As String
        Get
            Return _message
        End Get
    End Property

    Public ReadOnly Property Value As Integer
        Get
            Return _value
        End Get
    End Property

    Public ReadOnly Property Total As Integer
        Get
            Return _total
        End Get
    End Property

    Public ReadOnly Property IsIndeterminate As Boolean
        Get
            Return _isIndeterminate
        End Get
    End Property

    Public Property ProgressName As String
        Get
            Return _progressName
        End Get
        Set(ByVal value As String)
            ' VB string comparison treats Nothing and an empty string as equal, so switching
            ' between them raises no notifications.
            If value <> _progressName Then
                _progressName = value
                OnPropertyChanged("ProgressName")
                OnPropertyChanged("ShowProgressName")
            End If
        End Set
    End Property

    Public ReadOnly Property ShowProgressName As Boolean
        Get
            Return Not String.IsNullOrEmpty(_progressName)
        End Get
    End Property

    Public Sub SetProgress(ByVal value As Integer, Optional ByVal name As String = Nothing)
        SetProgress(value, value)
        ProgressName = name
    End Sub

    Public Sub SetProgress(ByVal value As Integer, ByVal textValue As Integer)
        _value = value
        ' The text count comes from textValue, which can differ from the bar's Value.
        _message = textValue & "/" & _textTotal

        ' For example, message "Loading", total 10 and value 3 give "Loading (3/10)". With a
        ' progress name set, the message stays "3/10".
        If Not String.IsNullOrEmpty(_originalMessage) AndAlso
            String.IsNullOrEmpty(_progressName) Then
            _message = _originalMessage & " (" & _message & ")"
        End If

        OnPropertyChanged("Value")
        OnPropertyChanged("Message")
    End Sub
End Class
