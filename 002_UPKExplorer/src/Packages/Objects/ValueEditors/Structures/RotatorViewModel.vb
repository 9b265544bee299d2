Imports UPK.Utils.Core

Namespace Packages.Objects.ValueEditors.Structures
    ''' <summary>
    ''' Edits an FRotator in degrees through bindable copies of Pitch, Yaw and Roll; OnSave writes all
    ''' three back in one Update call.
    ''' </summary>
    Public Class RotatorViewModel
        Inherits EditableObjectDataViewModelBase

        ''' <summary>
        ''' The rotator that OnSave writes into; the Double fields below hold the edits until then.
        ''' </summary>
        Private ReadOnly _value As FRotator

        Private _pitchValue As Double
        Private _yawValue As Double
        Private _rollValue As Double

        Public Sub New(value As FRotator)
            _value = value

            ' Read into the Double fields directly, bypassing the setters, so the fresh editor
            ' raises no change notification.
            _pitchValue = value.Pitch
            _yawValue = value.Yaw
            _rollValue = value.Roll
        End Sub

        Public Overrides ReadOnly Property DataType As String
            Get
                Return "Rotator"
            End Get
        End Property

        Public Property PitchValue As Double
            Get
                Return _pitchValue
            End Get
            Set(value As Double)
                ' The comparison is exact: a value that differs only in a late decimal, such as
                ' 90.0000001 against 90, still counts as a change and marks the editor dirty.
                If value <> _pitchValue Then
                    _pitchValue = value
                    IsDirty = True
                    OnPropertyChanged()
                End If
            End Set
        End Property

        Public Property YawValue As Double
            Get
                Return _yawValue
            End Get
            Set(value As Double)
                If value <> _yawValue Then
                    _yawValue = value
                    IsDirty = True
                    OnPropertyChanged()
                End If
            End Set
        End Property

        Public Property RollValue As Double
            Get
                Return _rollValue
            End Get
            Set(value As Double)
                ' Roll uses the same change test as pitch and yaw.
                If value <> _rollValue Then
                    _rollValue = value
                    IsDirty = True
                    OnPropertyChanged()
                End If
            End Set
        End Property

        Public Overrides ReadOnly Property RowCount As Integer
            Get
                ' Pitch, yaw and roll share one row.
                Return 1
            End Get
        End Property

        Protected Overrides Sub OnSave()
            ' The arguments go in pitch, yaw, roll order; all three are sent even when only one
            ' was edited.
            _value.Update(PitchValue, YawValue, RollValue)
        End Sub
    End Class
End Namespace
