' Wraps another editable data view model with a name and a flag for whether that name is shown.
' Row count, data type, saving and disposal are passed through to the wrapped content. The
' constructor subscribes to the content's property changes, so its dirty state and size difference
' are mirrored onto the wrapper. Disposing removes that subscription before disposing the content.
Imports System.ComponentModel

Namespace Packages.Objects
Public Class NamedEditableValueViewModel
    Inherits EditableObjectDataViewModelBase

    Private ReadOnly _content As EditableObjectDataViewModelBase
    Private _Name As String
    Private _ShowName As Boolean

    Public Sub New(name As String, content As EditableObjectDataViewModelBase, Optional showName As Boolean = True)
        _content = content
        _Name = name
        _ShowName = showName
        ' Without this handler, edits made inside the content would not mark the wrapper dirty or
        ' update its size difference; OnDispose removes it again.
        AddHandler _content.PropertyChanged, AddressOf OnContentPropertyChanged
    End Sub

    Public ReadOnly Property Name As String
        Get
            Return _Name
        End Get
    End Property

    Public ReadOnly Property ShowName As Boolean
        Get
            Return _ShowName
        End Get
    End Property

    Public ReadOnly Property Content As EditableObjectDataViewModelBase
        Get
            Return _content
        End Get
    End Property

    Public Overrides ReadOnly Property RowCount As Integer
        Get
            Return _content.RowCount
        End Get
    End Property

    Public Overrides ReadOnly Property DataType As String
        Get
            Return Content.DataType
        End Get
    End Property

    Protected Overrides Sub OnSave()
        _content.Save()
    End Sub

    Protected Overrides Sub OnDispose()
        If _content IsNot Nothing Then
            RemoveHandler _content.PropertyChanged, AddressOf OnContentPropertyChanged
            _content.Dispose()
        End If

        MyBase.OnDispose()
    End Sub

    ''' <summary>
    ''' Reads the current value from the content rather than from the event arguments, and ignores
    ''' every other property name, so the wrapper copies only the content's dirty state and size
    ''' difference.
    ''' </summary>
    Private Sub OnContentPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        If e.PropertyName = NameOf(IsDirty) Then
            IsDirty = _content.IsDirty
        ElseIf e.PropertyName = NameOf(SizeDiff) Then
            SizeDiff = _content.SizeDiff
        ElseIf e.PropertyName = NameOf(IsDirty) Then
            IsDirty = _content.IsDirty
        End If
    End Sub
End Class
End Namespace
