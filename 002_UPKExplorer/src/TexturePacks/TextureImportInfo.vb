' Holds a DDS file to import, its texture details, the package texture it targets, and any import
' error.
Imports System.IO
Imports UPK.Utils.Images

Namespace TexturePacks
    Public Class TextureImportInfo

        Public Property DDSFileInfo As FileInfo
        Public Property DDSTextureInfo As ITextureInfo
        Public Property PackageTextureInfo As ITextureInfo
        Public Property ImportErrorMessage As String

    End Class
End Namespace
