' Presents one imported texture: its key and import info, plus an error flag computed once from
' whether the import recorded an error message.
Namespace TexturePacks
Public Class DDSSummaryViewModel
    Inherits Presentation.ViewModelBase

    Private ReadOnly _key As String
    Private ReadOnly _textureInfo As TextureImportInfo
    Private ReadOnly _hasError As Boolean

    Public Sub New(key As String, textureInfo As TextureImportInfo)
        _key = key
        _textureInfo = textureInfo
        ' Fixed at construction, so a later change to ImportErrorMessage does not update HasError.
        _hasError = Not String.IsNullOrEmpty(textureInfo.ImportErrorMessage)
    End Sub

    Public ReadOnly Property Key As String
        Get
            Return _key
        End Get
    End Property

    Public ReadOnly Property TextureInfo As TextureImportInfo
        Get
            Return _textureInfo
        End Get
    End Property

    Public ReadOnly Property HasError As Boolean
        Get
            Return _hasError
        End Get
    End Property
End Class
End Namespace
