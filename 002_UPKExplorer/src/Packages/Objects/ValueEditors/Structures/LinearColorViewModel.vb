Imports UPK.Utils.Core

Namespace Packages.Objects.ValueEditors.Structures
    ''' <summary>
    ''' Edits an FLinearColor through bindable copies of R, G, B and A; OnSave writes all four back in one
    ''' Update call, which takes them in the stored order B, G, R, A.
    ''' </summary>
    Public Class LinearColorViewModel
        Inherits EditableObjectDataViewModelBase

        ''' <summary>
        ''' The color that OnSave writes into; the four fields below hold the edits until then.
        ''' </summary>
        Private ReadOnly _value As FLinearColor

        Private _rValue As Single
        Private _gValue As Single
        Private _bValue As Single
        Private _aValue As Single

        Public Sub New(value As FLinearColor)
            _value = value

            ' Filled through the fields, so construction leaves the editor clean, with no dirty
            ' marking and no notifications.
            _rValue = value.R
            _gValue = value.G
            _bValue = value.B
            _aValue = value.A
        End Sub

        Public Overrides ReadOnly Property DataType As String
            Get
                Return "LinearColor"
            End Get
        End Property

        Public Property RValue As Single
            Get
                Return _rValue
            End Get
            Set(value As Single)
                ' The Single comparison ignores equal values, but NaN never equals itself, so
                ' assigning NaN while the field already holds NaN still marks the editor dirty.
                If value <> _rValue Then
                    _rValue = value
                    IsDirty = True
                    OnPropertyChanged()
                End If
            End Set
        End Property

        Public Property GValue As Single
            Get
                Return _gValue
            End Get
            Set(value As Single)
                If value <> _gValue Then
                    _gValue = value
                    IsDirty = True
                    OnPropertyChanged()
                End If
            End Set
        End Property

        Public Property BValue As Single
            Get
                Return _bValue
            End Get
            Set(value As Single)
                If value <> _bValue Then
                    _bValue = value
                    IsDirty = True
                    OnPropertyChanged()
                End If
            End Set
        End Property

        Public Property AValue As Single
            Get
                Return _aValue
            End Get
            Set(value As Single)
                ' Alpha follows the same rule as the color channels: only a changed value marks
                ' the editor dirty.
                If value <> _aValue Then
                    _aValue = value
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
            ' Blue goes first and red third. With R=1, G=0.5, B=0 and A=1, the call is Update(0,
            ' 0.5, 1, 1); exchanging the first and third property names here would trade red and
            ' blue in the saved color.
            _value.Update(BValue, GValue, RValue, AValue)
        End Sub
    End Class
End Namespace
