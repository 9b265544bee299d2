Namespace Dialogs
''' <summary>
''' Tab whose content view model is created by the factory the first time Content is read (when
''' the tab is first shown), and disposed with the tab.
''' </summary>
Public Class LazyTabItemViewModel
    Inherits ViewModelBase

    Private ReadOnly _header As String
    Private ReadOnly _factory As Func(Of ViewModelBase)
    Private ReadOnly _foreground As Brush
    Private _content As ViewModelBase

    Public Sub New(ByVal header As String, ByVal factory As Func(Of ViewModelBase))
        Me.New(header, factory, SystemColors.ControlTextBrush)
    End Sub

    Public Sub New(ByVal header As String, ByVal factory As Func(Of ViewModelBase), ByVal foreground As Brush)
        _header = header
        _factory = factory
        _foreground = foreground
    End Sub

    Public ReadOnly Property Header As String
        Get
            Return _header
        End Get
    End Property

    Public ReadOnly Property Foreground As Brush
        Get
            Return _foreground
        End Get
    End Property

    Public ReadOnly Property Content As ViewModelBase
        Get
            If _content Is Nothing Then _content = _factory()
            Return _content
        End Get
    End Property

    Protected Overrides Sub OnDispose()
        ' Factories may return objects their owner also disposes; a second Dispose does nothing.
        If _content IsNot Nothing Then
            _content.Dispose()
            _content = Nothing
        End If

        MyBase.OnDispose()
    End Sub
End Class
End Namespace
