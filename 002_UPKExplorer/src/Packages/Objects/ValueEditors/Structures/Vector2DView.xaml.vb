' Edits a two-component vector as one row. The constructor copies X and Y into private fields, and
' the bound XValue and YValue setters change only those copies and mark the editor dirty. OnSave
' then writes both back to the wrapped FVector2D through Update.
Imports UPK.Utils
Imports UPK.Utils.Core

Namespace Packages.Objects.ValueEditors.Structures
Public Class Vector2DViewModel
    Inherits EditableObjectDataViewModelBase

    Private ReadOnly _value As FVector2D

    Private _xValue As Single
    Private _yValue As Single

    Public Sub New(value As FVector2D)
        _value = value

        ' Save values for binding
        _xValue = value.X
        _yValue = value.Y
    End Sub

    Public Overrides ReadOnly Property DataType As String
        Get
            Return "Vector2D"
        End Get
    End Property

    Public Property XValue As Single
        Get
            Return _xValue
        End Get
        Set(value As Single)
            ' Assigning the same value is ignored, so rebinding an unchanged number neither flags
            ' the editor dirty nor raises a change notification.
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

    Public Overrides ReadOnly Property RowCount As Integer
        Get
            Return 1
        End Get
    End Property

    Protected Overrides Sub OnSave()
        _value.Update(XValue, YValue)
    End Sub

End Class

Partial Public Class Vector2DView
End Class
End Namespace
