' Holds one float value for editing and hands it back through a callback supplied by the caller
' when the model saves. The setter ignores values equal to the current one, so only a real change
' marks the model dirty and raises a change notification.
Namespace Packages.Objects.ValueEditors.SimpleTypes
    Public Class FloatView

    End Class

    Public Class FloatViewModel
        Inherits EditableObjectDataViewModelBase

        Private ReadOnly _saveAction As Action(Of Single)
        Private _floatValue As Single

        Public Sub New(floatValue As Single, saveAction As Action(Of Single))
            _floatValue = floatValue
            _saveAction = saveAction
        End Sub

        Public Property FloatValue As Single
            Get
                Return _floatValue
            End Get
            Set(value As Single)
                If value <> _floatValue Then
                    _floatValue = value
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

        Public Overrides ReadOnly Property DataType As String
            Get
                Return "Float"
            End Get
        End Property

        Protected Overrides Sub OnSave()
            ' The callback gets the latest edited value, not the one passed to the constructor.
            _saveAction.Invoke(_floatValue)
        End Sub
    End Class
End Namespace
