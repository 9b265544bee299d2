' Editors for a boolean stored as a byte, a boolean stored as an Int32, and a plain byte. Each
' keeps the raw stored value and, where it applies, a boolean mirror. A change through either
' property updates the other, raises notifications for both and marks the model dirty. On save,
' the raw value goes to the action the caller supplied.
Imports System.Windows.Controls
Imports EVBENIA.Presentation

Namespace Packages.Objects.ValueEditors.SimpleTypes

#Region " Bool as Byte "
Partial Public Class BoolAsByteView
    Inherits UserControl
End Class

Public Class BoolAsByteViewModel
    Inherits EditableObjectDataViewModelBase

    Private ReadOnly _saveAction As Action(Of Byte)

    Private _byteValue As Byte
    Private _boolValue As Boolean

    Public Sub New(byteValue As Byte, saveAction As Action(Of Byte))
        _byteValue = byteValue
        ' Any nonzero byte reads as True, so a stored 2 shows as checked but keeps its value 2
        ' until the box is toggled.
        _boolValue = byteValue > 0

        _saveAction = saveAction
    End Sub

    Public Property BoolValue As Boolean
        Get
            Return _boolValue
        End Get
        Set
            ' The early return leaves IsDirty untouched when nothing changed. For example, setting
            ' True on a stored 2 keeps the 2.
            If Value = _boolValue Then Return

            _boolValue = Value
            ' Writing through the boolean normalizes the raw value to exactly 1 or 0.
            _byteValue = If(_boolValue, CByte(1), CByte(0))
            ' The linked raw property is announced as well, so bindings to either property stay in
            ' step.
            OnPropertyChanged(NameOf(ByteValue))

            IsDirty = True
            OnPropertyChanged()
        End Set
    End Property

    Public Property ByteValue As Byte
        Get
            Return _byteValue
        End Get
        Set
            If Value = _byteValue Then Return

            _byteValue = Value
            _boolValue = _byteValue > 0
            OnPropertyChanged(NameOf(BoolValue))

            IsDirty = True
            OnPropertyChanged()
        End Set
    End Property

    Public Overrides ReadOnly Property RowCount As Integer
        Get
            Return 1
        End Get
    End Property

    Public Overrides ReadOnly Property DataType As String
        Get
            Return "Boolean stored as byte"
        End Get
    End Property

    Protected Overrides Sub OnSave()
        ' The current raw byte is handed to the caller's action; this model does not know where
        ' the byte is stored.
        _saveAction.Invoke(_byteValue)
    End Sub
End Class
#End Region

#Region " Bool as Int32 "
Partial Public Class BoolAsInt32View
    Inherits UserControl
End Class

Public Class BoolAsInt32ViewModel
    Inherits EditableObjectDataViewModelBase

    Private ReadOnly _saveAction As Action(Of Int32)

    Private _intValue As Int32
    Private _boolValue As Boolean

    Public Sub New(intValue As Int32, saveAction As Action(Of Int32))
        _intValue = intValue
        ' The test is greater than zero, so negative values such as -1 read as False, unlike the
        ' byte version where every nonzero value is True.
        _boolValue = intValue > 0

        _saveAction = saveAction
    End Sub

    Public Property BoolValue As Boolean
        Get
            Return _boolValue
        End Get
        Set
            If Value = _boolValue Then Return

            _boolValue = Value
            _intValue = If(_boolValue, 1, 0)
            OnPropertyChanged(NameOf(IntValue))

            IsDirty = True
            OnPropertyChanged()
        End Set
    End Property

    Public Property IntValue As Int32
        Get
            Return _intValue
        End Get
        Set
            If Value = _intValue Then Return

            _intValue = Value
            ' Setting IntValue to -1 marks the model dirty and saves -1, while BoolValue stays
            ' False.
            _boolValue = _intValue > 0
            OnPropertyChanged(NameOf(BoolValue))

            IsDirty = True
            OnPropertyChanged()
        End Set
    End Property

    Public Overrides ReadOnly Property RowCount As Integer
        Get
            Return 1
        End Get
    End Property

    Public Overrides ReadOnly Property DataType As String
        Get
            Return "Boolean stored as Int32"
        End Get
    End Property

    ''' <summary>
    ''' As with the byte variant, the raw Int32 is saved, not the boolean, so an untouched value
    ''' such as 7 round-trips unchanged.
    ''' </summary>
    Protected Overrides Sub OnSave()
        _saveAction.Invoke(_intValue)
    End Sub
End Class
#End Region

#Region " Byte "
Partial Public Class ByteView
    Inherits UserControl
End Class

''' <summary>
''' Plain byte editor with no derived state: only ByteValue, the dirty flag and the save action.
''' </summary>
Public Class ByteViewModel
    Inherits EditableObjectDataViewModelBase

    Private ReadOnly _saveAction As Action(Of Byte)

    Private _byteValue As Byte

    Public Sub New(byteValue As Byte, saveAction As Action(Of Byte))
        _byteValue = byteValue

        _saveAction = saveAction
    End Sub

    Public Property ByteValue As Byte
        Get
            Return _byteValue
        End Get
        Set
            ' Assigning the same byte again neither marks the model dirty nor raises a
            ' notification.
            If Value = _byteValue Then Return

            _byteValue = Value

            IsDirty = True
            OnPropertyChanged()
        End Set
    End Property

    Public Overrides ReadOnly Property RowCount As Integer
        Get
            Return 1
        End Get
    End Property

    Public Overrides ReadOnly Property DataType As String
        Get
            Return "Byte"
        End Get
    End Property

    Protected Overrides Sub OnSave()
        _saveAction.Invoke(_byteValue)
    End Sub
End Class
#End Region

End Namespace
