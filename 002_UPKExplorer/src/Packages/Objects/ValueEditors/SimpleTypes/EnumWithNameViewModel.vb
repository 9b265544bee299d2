Imports UPK.Utils.Adapters
Imports UPK.Utils.Core

Namespace Packages.Objects.ValueEditors.SimpleTypes
    ''' <summary>
    ''' An enum stored as its type name plus a value name, shown on one row. Both names are picked
    ''' from the name table and each saves through its own callback.
    ''' </summary>
    Public Class EnumWithNameViewModel
        Inherits EditableObjectDataCollectionViewModelBase

        Public Sub New(enumType As INameAdapter, enumSave As Action(Of UNameIndex), value As INameAdapter, valueSave As Action(Of UNameIndex), tagType As String, valueString As String, dialogService As IPackageDialogService)
            ' tagType is the enum type's name as the adapter reports it.
            _EnumType = New NameViewModel(enumType, enumSave, tagType, dialogService)
            _EnumValue = New NameViewModel(value, valueSave, valueString, dialogService)
            _properties.Add(_EnumType)
            _properties.Add(_EnumValue)
            InitProperties()
        End Sub

        Public ReadOnly Property EnumType As NameViewModel
        Public ReadOnly Property EnumValue As NameViewModel

        Public Overrides ReadOnly Property DataType As String
            Get
                Return "Enum stored as name"
            End Get
        End Property

        Public Overrides ReadOnly Property RowCount As Integer
            Get
                Return 1
            End Get
        End Property
    End Class
End Namespace
