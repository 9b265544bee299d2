' Declares another package used as external storage, named in lower case, that returns the source
' textures for a lower-case texture object name.
Imports UPK.Utils.Adapters.Objects.Textures

Namespace ExternalStorages.Packages
    Public Interface IExternalPackage
        Inherits IExternalStorage

#Region "Properties"
        ReadOnly Property PackageLowerCaseName As String
#End Region

#Region "Methods"
        Function GetSourceTextures(textureObjectNameLowerCase As String) As IEnumerable(Of ITexture2DAdapter)
#End Region

    End Interface
End Namespace
