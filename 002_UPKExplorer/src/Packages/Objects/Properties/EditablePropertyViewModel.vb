' Wraps a single property whose value is edited by a separate content view model. Row count and
' Save are forwarded to that content. Its IsDirty and SizeDiff changes are copied onto this
' property through its PropertyChanged event. Dispose detaches the handler and then disposes the
' content.
Imports System.ComponentModel
Imports UPK.Utils.Adapters.Objects.Properties

Namespace Packages.Objects.Properties
Public Class EditablePropertyViewModel
    Inherits PropertyViewModelBase

    Private ReadOnly _content As EditableObjectDataViewModelBase

    Public Sub New(value As FObjectPropertyAdapterBase, parent As IPropertyInfo, content As EditableObjectDataViewModelBase)
        MyBase.New(value, parent)
        _content = content
        ' Without this handler, edits in the content would not mark the property dirty; OnDispose
        ' removes it.
        AddHandler _content.PropertyChanged, AddressOf OnContentPropertyChanged
    End Sub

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

    Protected Overrides Sub OnSave()
        _content.Save()
    End Sub

    Protected Overrides Sub OnDispose()

        If (_content IsNot Nothing) Then
            RemoveHandler _content.PropertyChanged, AddressOf OnContentPropertyChanged
            _content.Dispose()
        End If

        MyBase.OnDispose()

    End Sub

    Private Sub OnContentPropertyChanged(sender As Object, e As PropertyChangedEventArgs)

        ' There is only one content object, so its values are copied directly rather than
        ' aggregated.
        If (e.PropertyName = NameOf(EditableObjectDataViewModelBase.IsDirty)) Then
            IsDirty = _content.IsDirty
        ElseIf (e.PropertyName = NameOf(EditableObjectDataViewModelBase.SizeDiff)) Then
            SizeDiff = _content.SizeDiff
        End If

    End Sub

End Class
End Namespace
