Imports UPK.Utils.Adapters
Imports UPK.Utils.Core

Namespace Packages.Objects.ValueEditors.SimpleTypes
    ''' <summary>
    ''' An enum stored as its type name plus one value byte, shown on one row: the type name is picked
    ''' like any name, the byte is typed in. Each part saves through its own callback.
    ''' </summary>
    Public Class EnumWithByteViewModel
        Inherits EditableObjectDataCollectionViewModelBase

        Public Sub New(enumType As INameAdapter, tagType As String, value As Byte, enumSave As Action(Of UNameIndex), valueSave As Action(Of Byte), dialogService As IPackageDialogService)
            ' tagType is the enum type's name as the adapter reports it.
            _EnumType = New NameViewModel(enumType, enumSave, tagType, dialogService)
            _EnumValue = New ByteViewModel(value, valueSave)
            _properties.Add(_EnumType)
            _properties.Add(_EnumValue)
            InitProperties()
        End Sub

        Public ReadOnly Property EnumType As NameViewModel
        Public ReadOnly Property EnumValue As ByteViewModel

        Public Overrides ReadOnly Property DataType As String
            Get
                Return "Enum stored as byte"
            End Get
        End Property

        Public Overrides ReadOnly Property RowCount As Integer
            Get
                Return 1
            End Get
        End Property
    End Class
End Namespace
