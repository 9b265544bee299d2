Namespace Packages.Objects.ValueEditors.SimpleTypes
    Public Class IntView

    End Class

    ''' <summary>
    ''' View model for editing one Integer: it keeps the value locally, marks itself dirty when the
    ''' value changes, and leaves persisting it to the callback given at construction.
    ''' </summary>
    Public Class IntViewModel
        Inherits EditableObjectDataViewModelBase

        ''' <summary>
        ''' OnSave calls this with the current value, so it must not be Nothing when a save happens.
        ''' </summary>
        Private ReadOnly _saveAction As Action(Of Integer)
        Private _intValue As Integer

        ''' <summary>
        ''' floatValue is the Integer start value; assigning the field directly skips the IntValue
        ''' setter, so construction neither sets IsDirty nor raises a change notification.
        ''' </summary>
        Public Sub New(floatValue As Integer, saveAction As Action(Of Integer))
            _intValue = floatValue
            _saveAction = saveAction
        End Sub

        Public Overrides ReadOnly Property DataType As String
            Get
                Return "Int32"
            End Get
        End Property

        Public Property IntValue As Integer
            Get
                Return _intValue
            End Get
            Set(value As Integer)
                ' Assigning the current value leaves IsDirty and notifications untouched.
                If value <> _intValue Then
                    _intValue = value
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
        ''' Hands the edited value to the caller's callback, which does the actual write-back.
        ''' </summary>
        Protected Overrides Sub OnSave()
            ' Sends the last value set through IntValue, or the constructor value if IntValue was
            ' never changed.
            _saveAction.Invoke(_intValue)
        End Sub
    End Class
End Namespace
