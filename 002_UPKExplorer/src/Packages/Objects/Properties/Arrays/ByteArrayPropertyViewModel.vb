' View model for an array property shown as raw bytes. The constructor reads the adapter's element
' count, its bytes as space-separated hex text and the byte count. Those values then drive the row
' sizing, whether the hex is shown inline, and a binary detail dialog opened through the dialog
' displayer.
Imports System.Windows.Input
Imports UPK.Explorer.Packages.Objects.ValueEditors
Imports EVBENIA.Presentation
Imports EVBENIA.Presentation.Dialogs
Imports UPK.Utils
Imports UPK.Utils.Adapters.Objects.Properties

Namespace Packages.Objects.Properties.Arrays
Public Class ByteArrayPropertyViewModel
    Inherits PropertyViewModelBase

    Sub New(value As FObjectArrayPropertyAdapter, parent As IPropertyInfo, propertyDisplayer As IDialogDisplayer)
        MyBase.New(value, parent)

        _propertyDisplayer = propertyDisplayer

        _Count = value.Count
        ' BitConverter.ToString yields text like "0A-FF-10", which becomes "0A FF 10". It is
        ' computed once here, as is ByteCount.
        _ValueHex = BitConverter.ToString(value.ValueAsBytes).Replace("-", " ")
        _ByteCount = value.ValueAsBytes.Count()

        _ShowDataCommand = New AsyncRelayCommand(AddressOf ShowDataCommandExecuteAsync)

    End Sub

    Private ReadOnly _propertyDisplayer As IDialogDisplayer
    Private _Count As Integer
    Private _ValueHex As String
    Private _ByteCount As Integer
    Private _ShowDataCommand As ICommand

    Public Overrides ReadOnly Property TagType As String
        Get
            ' The base tag type is followed by the element count in brackets.
            Return $"{MyBase.TagType}[{Count}]"
        End Get
    End Property

    Public ReadOnly Property Count As Integer
        Get
            Return _Count
        End Get
    End Property

    Public ReadOnly Property ValueHex As String
        Get
            Return _ValueHex
        End Get
    End Property

    Public ReadOnly Property ByteCount As Integer
        Get
            Return _ByteCount
        End Get
    End Property

    Public ReadOnly Property ShowDataCommand As ICommand
        Get
            Return _ShowDataCommand
        End Get
    End Property

    Public Overrides ReadOnly Property RowCount As Integer
        Get
            ' Integer division counts only full 32-byte rows, so 70 bytes give 2 rows. 10 bytes
            ' give 0, which is raised to 1.
            Return Math.Max(ByteCount \ PropertiesConstants.BytesPerRow, 1)
        End Get
    End Property

    Public ReadOnly Property CanShowHex As Boolean
        Get
            ' Hex is shown inline only up to 32 bytes, at most one full row.
            Return (ByteCount <= PropertiesConstants.MaxDisplayByteCount)
        End Get
    End Property

    Public Overrides ReadOnly Property DataType As String
        Get
            ' This uses the adapter's element count, not ByteCount.
            Return $"Array ({_Count} items)"
        End Get
    End Property

    Protected Overrides Sub OnSave()
    End Sub

    Private Async Function ShowDataCommandExecuteAsync() As Task

        ' The dialog receives the hex text and byte count that were captured at construction.
        Await _propertyDisplayer.ShowDialogAsync(New BinaryDataDetailViewModel(PropInfo, ValueHex, ByteCount))

    End Function

End Class
End Namespace
