Imports EVBENIA.Presentation.Dialogs
Imports UPK.Explorer.Packages.Objects.Properties

Namespace Packages.Objects.ValueEditors.Structures
    ''' <summary>
    ''' A structure with no dedicated editor, shown read-only as raw bytes under its type name.
    ''' </summary>
    Public Class UnknownStructViewModel
        Inherits UnknownDataViewModel

        Private ReadOnly _typeName As String

        Public Sub New(typeName As String, propInfo As IPropertyInfo, data As Byte(), propertyDisplayer As IDialogDisplayer)
            MyBase.New(Nothing, propInfo, data, propertyDisplayer)
            _typeName = typeName
        End Sub

        Public Overrides ReadOnly Property DataType As String
            Get
                Return _typeName
            End Get
        End Property
    End Class
End Namespace
