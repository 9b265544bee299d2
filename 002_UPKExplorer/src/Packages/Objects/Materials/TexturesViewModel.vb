' Lists a material's distinct texture references as editable "Texture" entries. The constructor
' asks the material adapter for its unique texture references and wraps each one in an
' object-reference editor tied to the Texture2D class. Unlike MaterialsViewModel, it passes
' Nothing where that class passes its edit callback. If reading the references throws, the message
' is kept and exposed through ErrorMessage and HasError instead of propagating. InitProperties
' runs whether or not the loop failed, so entries added before a failure are still shown.
Imports UPK.Utils.Adapters.Objects.Materials
Imports UPK.Utils.Adapters
Imports UPK.Explorer.Packages.Objects.ValueEditors
Imports UPK.Utils
Imports UPK.Explorer.Packages.Objects.ValueEditors.SimpleTypes

Namespace Packages.Objects.Materials
    Public Class TexturesViewModel
        Inherits EditableObjectDataCollectionViewModelBase

        Private ReadOnly _value As IMaterialBaseAdapter
        Private _ErrorMessage As String

        Public Sub New(value As IMaterialBaseAdapter, package As IPackageAdapter, dialogService As IPackageDialogService)
            If value Is Nothing Then
                Throw New ArgumentNullException(NameOf(value))
            End If

            _value = value

            Try
                For Each _texture In value.GetUniqueTextureReferences()
                    _properties.Add(New NamedEditableValueViewModel("Texture",
                                    New ObjectReferenceViewModel(_texture, UConstants.Texture2D, package, dialogService, Nothing),
                                    True))
                Next
            Catch ex As Exception
                ' The field is set directly with no property-change notification, because this
                ' only happens while the constructor runs.
                _ErrorMessage = ex.Message
            End Try

            InitProperties()
        End Sub

        Public Overrides ReadOnly Property DataType As String
            Get
                Return "Textures"
            End Get
        End Property

        Public ReadOnly Property ErrorMessage As String
            Get
                Return _ErrorMessage
            End Get
        End Property

        Public ReadOnly Property HasError As Boolean
            Get
                Return (Not String.IsNullOrEmpty(ErrorMessage))
            End Get
        End Property
    End Class
End Namespace
