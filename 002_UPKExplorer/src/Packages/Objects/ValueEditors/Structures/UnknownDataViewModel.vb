Imports EVBENIA.Presentation
Imports EVBENIA.Presentation.Dialogs
Imports UPK.Explorer.Packages.Objects.Properties
Imports UPK.Utils.Adapters

Namespace Packages.Objects.ValueEditors.Structures
    ''' <summary>
    ''' Read-only editor for data without a known layout. It shows the raw bytes as hex, and the
    ''' detail dialog shows them in full.
    ''' </summary>
    Public Class UnknownDataViewModel
        Inherits EditableObjectDataViewModelBase

        Private ReadOnly _propertyDisplayer As IDialogDisplayer

        Public Sub New(package As IPackageAdapter, propInfo As IPropertyInfo, data As Byte(), propertyDisplayer As IDialogDisplayer)
            _PropInfo = propInfo
            ' "0A-FF" becomes "0A FF", as in UnsupportedPropertyViewModel.
            _ValueHex = BitConverter.ToString(data).Replace("-", " ")
            _ByteCount = data.Length

            _propertyDisplayer = propertyDisplayer

            _ShowDataCommand = New AsyncRelayCommand(AddressOf ShowDataCommandExecuteAsync)
        End Sub

        Public ReadOnly Property PropInfo As IPropertyInfo
        Public ReadOnly Property ValueHex As String
        Public ReadOnly Property ByteCount As Integer

        Public ReadOnly Property ShowDataCommand As ICommand

        Public Overrides ReadOnly Property DataType As String
            Get
                Return PropInfo.DataType
            End Get
        End Property

        Public Overrides ReadOnly Property RowCount As Integer
            Get
                ' One row per 32 bytes, at least one.
                Return Math.Max(ByteCount \ PropertiesConstants.BytesPerRow, 1)
            End Get
        End Property

        Public ReadOnly Property CanShowHex As Boolean
            Get
                ' Values over 32 bytes are not shown inline and need the detail dialog.
                Return ByteCount <= PropertiesConstants.MaxDisplayByteCount
            End Get
        End Property

        ''' <summary>
        ''' The bytes cannot be edited here, so saving writes nothing back.
        ''' </summary>
        Protected Overrides Sub OnSave()
        End Sub

        Private Async Function ShowDataCommandExecuteAsync() As Task
            Await _propertyDisplayer.ShowDialogAsync(New BinaryDataDetailViewModel(PropInfo, ValueHex, ByteCount))
        End Function
    End Class
End Namespace
