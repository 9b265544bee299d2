Imports UPK.Utils.Core

Namespace Packages.Objects.ValueEditors.Structures
    ''' <summary>
    ''' Edits an FColor through bindable copies of R, G, B and A; OnSave writes all four back in one
    ''' Update call, which takes them in the stored order B, G, R, A.
    ''' </summary>
    Public Class ColorViewModel
        Inherits EditableObjectDataViewModelBase

        ''' <summary>
        ''' The FColor that OnSave writes back to; the getters and setters below never touch it.
        ''' </summary>
        Private ReadOnly _value As FColor

        ''' <summary>
        ''' Working copies of the four channels, so edits stay local until save.
        ''' </summary>
        Private _rValue As Byte
        Private _gValue As Byte
        Private _bValue As Byte
        Private _aValue As Byte

        Public Sub New(value As FColor)
            _value = value

            ' Seeding the copies from the stored channels means the editor starts at the current
            ' color.
            _rValue = value.R
            _gValue = value.G
            _bValue = value.B
            _aValue = value.A
        End Sub

        Public Overrides ReadOnly Property DataType As String
            Get
                Return "Color"
            End Get
        End Property

        Public Property RValue As Byte
            Get
                Return _rValue
            End Get
            Set(value As Byte)
                ' Setting a channel to its current value (for example R already 128 set to 128)
                ' changes nothing and does not mark the row dirty.
                If value <> _rValue Then
                    _rValue = value
                    IsDirty = True
                    OnPropertyChanged()
                End If
            End Set
        End Property

        Public Property GValue As Byte
            Get
                Return _gValue
            End Get
            Set(value As Byte)
                ' Same rule as RValue: only a real change sets IsDirty and notifies.
                If value <> _gValue Then
                    _gValue = value
                    IsDirty = True
                    OnPropertyChanged()
                End If
            End Set
        End Property

        Public Property BValue As Byte
            Get
                Return _bValue
            End Get
            Set(value As Byte)
                ' Same rule as RValue: only a real change sets IsDirty and notifies.
                If value <> _bValue Then
                    _bValue = value
                    IsDirty = True
                    OnPropertyChanged()
                End If
            End Set
        End Property

        Public Property AValue As Byte
            Get
                Return _aValue
            End Get
            Set(value As Byte)
                ' Alpha follows the same rule; it is saved together with the three color channels.
                If value <> _aValue Then
                    _aValue = value
                    IsDirty = True
                    OnPropertyChanged()
                End If
            End Set
        End Property

        ''' <summary>
        ''' All four channels are shown together on a single row.
        ''' </summary>
        Public Overrides ReadOnly Property RowCount As Integer
            Get
                Return 1
            End Get
        End Property

        Protected Overrides Sub OnSave()
            ' Arguments follow Update's B, G, R, A order; passing RValue first instead would swap
            ' red and blue in the saved color.
            _value.Update(BValue, GValue, RValue, AValue)
        End Sub
    End Class
End Namespace
