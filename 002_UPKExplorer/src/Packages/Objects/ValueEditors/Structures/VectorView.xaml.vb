' Edits a three-component vector as one row, the same way as the two-component editor. X, Y and Z
' are copied into fields at construction, and the bound setters change only those copies and flag
' the editor dirty. OnSave pushes all three into the wrapped FVector with one Update call.
Imports UPK.Utils
Imports UPK.Utils.Core

Namespace Packages.Objects.ValueEditors.Structures
Public Class VectorViewModel
    Inherits EditableObjectDataViewModelBase

    Private ReadOnly _value As FVector

    Private _xValue As Single
    Private _yValue As Single
    Private _zValue As Single

    Public Sub New(value As FVector)
        ' The FVector is kept so OnSave can write to the same instance this editor was built from.
        _value = value

        ' Save values for binding
        _xValue = _value.X
        _yValue = _value.Y
        _zValue = _value.Z
    End Sub

    Public Overrides ReadOnly Property DataType As String
        Get
            Return "Vector"
        End Get
    End Property

    Public Property XValue As Single
        Get
            Return _xValue
        End Get
        Set(value As Single)
            If value <> _xValue Then
                _xValue = value
                IsDirty = True
                OnPropertyChanged()
            End If
        End Set
    End Property

    Public Property YValue As Single
        Get
            Return _yValue
        End Get
        Set(value As Single)
            If value <> _yValue Then
                _yValue = value
                IsDirty = True
                OnPropertyChanged()
            End If
        End Set
    End Property

    Public Property ZValue As Single
        Get
            Return _zValue
        End Get
        Set(value As Single)
            If value <> _zValue Then
                _zValue = value
                IsDirty = True
                OnPropertyChanged()
            End If
        End Set
    End Property

    Public Overrides ReadOnly Property RowCount As Integer
        Get
            Return 1
        End Get
    End Property

    ''' <summary>
    ''' Saves all current field values even if only one was edited; untouched components are written
    ''' back unchanged.
    ''' </summary>
    Protected Overrides Sub OnSave()
        _value.Update(XValue, YValue, ZValue)
    End Sub

End Class

Partial Public Class VectorView
End Class
End Namespace
