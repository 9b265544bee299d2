Imports UPK.Utils.Core

Namespace Packages.Objects.ValueEditors.Structures
    ''' <summary>
    ''' Edits an FQuat through bindable copies of X, Y, Z and W; OnSave writes all four back in one
    ''' Update call.
    ''' </summary>
    Public Class QuatViewModel
        Inherits EditableObjectDataViewModelBase

        ''' <summary>
        ''' The quaternion that OnSave writes into; until then only the four copies below change.
        ''' </summary>
        Private ReadOnly _value As FQuat

        Private _xValue As Single
        Private _yValue As Single
        Private _zValue As Single
        Private _wValue As Single

        Public Sub New(value As FQuat)
            _value = value

            ' Copied straight into the fields, so a new editor has raised no change and set no
            ' dirty flag.
            _xValue = value.X
            _yValue = value.Y
            _zValue = value.Z
            _wValue = value.W
        End Sub

        Public Overrides ReadOnly Property DataType As String
            Get
                Return "Quat"
            End Get
        End Property

        Public Property XValue As Single
            Get
                Return _xValue
            End Get
            Set(value As Single)
                ' Each setter compares with <> on Single. An equal value is dropped without
                ' notification; a different one marks the editor dirty before bindings hear of it.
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

        Public Property WValue As Single
            Get
                Return _wValue
            End Get
            Set(value As Single)
                ' W follows the same rule. Nothing here renormalizes the four values, so they are
                ' saved exactly as entered.
                If value <> _wValue Then
                    _wValue = value
                    IsDirty = True
                    OnPropertyChanged()
                End If
            End Set
        End Property

        Public Overrides ReadOnly Property RowCount As Integer
            Get
                ' One row holds all four components; MatrixViewModel stacks four of these for a
                ' matrix.
                Return 1
            End Get
        End Property

        Protected Overrides Sub OnSave()
            ' All four go out in one call in X, Y, Z, W order, so a single edited component is
            ' saved together with the three unchanged ones.
            _value.Update(XValue, YValue, ZValue, WValue)
        End Sub
    End Class
End Namespace
