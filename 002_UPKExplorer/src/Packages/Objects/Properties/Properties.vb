' View models that show one object property in the explorer. PropertyViewModelBase wraps a
' property adapter, builds a PropertyInfo from the adapter's tag name, tag type and the given
' parent, and passes the adapter's values through. PropertyViewModel shows a supported property in
' a single row. UnsupportedPropertyViewModel shows the raw bytes as hex, sizes itself by byte
' count, and opens a binary detail dialog through the injected displayer. Neither subclass writes
' anything back on save.
Imports System.ComponentModel
Imports System.Windows.Controls
Imports System.Windows.Input
Imports EVBENIA.Presentation
Imports EVBENIA.Presentation.Dialogs
Imports UPK.Utils.Adapters.Objects.Properties

Namespace Packages.Objects.Properties

#Region " Unknown Objects "
Partial Public Class UnsupportedPropertyView
    Inherits UserControl
End Class

Public Class UnsupportedPropertyViewModel
    Inherits PropertyViewModelBase

    Private ReadOnly _propertyDisplayer As IDialogDisplayer

    Public Sub New(value As FObjectPropertyAdapter, parent As IPropertyInfo, propertyDisplayer As IDialogDisplayer)
        MyBase.New(value, parent)

        ' BitConverter gives "0A-FF"; replacing the hyphens yields "0A FF" with ByteCount 2, and
        ' this spaced text is what the detail dialog later receives.
        _ValueHex = BitConverter.ToString(value.ValueAsBytes).Replace("-", " ")
        _ByteCount = value.ValueAsBytes.Count

        _propertyDisplayer = propertyDisplayer

        _ShowDataCommand = New AsyncRelayCommand(AddressOf ShowDataCommandExecuteAsync)
    End Sub

    Public ReadOnly Property ValueHex As String
    Public ReadOnly Property ByteCount As Integer

    Public ReadOnly Property ShowDataCommand As ICommand

    Public Overrides ReadOnly Property RowCount As Integer
        Get
            ' Integer division drops a partial last row, so two and a half rows of bytes give 2;
            ' fewer bytes than one row, including zero, still give 1.
            Return Math.Max(ByteCount \ PropertiesConstants.BytesPerRow, 1)
        End Get
    End Property

    Public ReadOnly Property CanShowHex As Boolean
        Get
            ' The limit is inclusive: a count exactly equal to MaxDisplayByteCount still counts as
            ' displayable.
            Return ByteCount <= PropertiesConstants.MaxDisplayByteCount
        End Get
    End Property

    ''' <summary>
    ''' Raw bytes of an unsupported property are view-only, so saving has nothing to push.
    ''' </summary>
    Protected Overrides Sub OnSave()
    End Sub

    Private Async Function ShowDataCommandExecuteAsync() As Task
        ' The dialog gets the already formatted hex and count, not the adapter, so it cannot
        ' change the property.
        Await _propertyDisplayer.ShowDialogAsync(New ValueEditors.BinaryDataDetailViewModel(PropInfo, ValueHex, ByteCount))
    End Function
End Class

Public MustInherit Class PropertyViewModelBase
    Inherits EditableObjectDataViewModelBase

    Private _value As FObjectPropertyAdapterBase
    Private ReadOnly _propInfo As IPropertyInfo

    Public Sub New(value As FObjectPropertyAdapterBase, parent As IPropertyInfo)
        _value = value
        ' The PropertyInfo is built once here, so the tag name, type and parent are fixed for the
        ' view model's lifetime.
        _propInfo = New PropertyInfo(value.TagName, value.TagType, parent)
    End Sub

    Public Overridable ReadOnly Property TagName As String
        Get
            Return _value.TagName
        End Get
    End Property

    Public ReadOnly Property PropInfo As IPropertyInfo
        Get
            Return _propInfo
        End Get
    End Property

    ''' <summary>
    ''' DataType reads the overridable TagType, so a subclass overriding TagType also changes
    ''' DataType.
    ''' </summary>
    Public Overrides ReadOnly Property DataType As String
        Get
            Return TagType
        End Get
    End Property

    Public Overridable ReadOnly Property TagType As String
        Get
            Return _value.TagType
        End Get
    End Property

    Public Overridable ReadOnly Property IsUnknownName As Boolean
        Get
            Return _value.IsUnknownName
        End Get
    End Property

    Public Overridable ReadOnly Property Value As String
        Get
            Return _value.ValueString
        End Get
    End Property

    Public Overridable ReadOnly Property IsSupported As Boolean
        Get
            Return _value.IsSupported
        End Get
    End Property

    Public Overridable ReadOnly Property ShowName As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' After disposal, any getter that reads the adapter would throw a NullReferenceException, so
    ''' bindings must not read them afterwards.
    ''' </summary>
    Protected Overrides Sub OnDispose()
        _value = Nothing
        MyBase.OnDispose()
    End Sub
End Class

Partial Public Class PropertyView
    Inherits UserControl
End Class

Public Class PropertyViewModel
    Inherits PropertyViewModelBase

    Public Sub New(value As FObjectPropertyAdapterBase, parent As IPropertyInfo)
        MyBase.New(value, parent)
    End Sub

    Public Overrides ReadOnly Property RowCount As Integer
        Get
            Return 1
        End Get
    End Property

    Protected Overrides Sub OnSave()
    End Sub
End Class
#End Region

End Namespace
