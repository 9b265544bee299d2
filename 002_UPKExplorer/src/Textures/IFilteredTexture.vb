' Declares texture attributes for filtering: storage presence, main-game flag, pixel format and
' its name, type and TFC.
Imports UPK.Utils.Adapters.Objects.Textures

Namespace Textures
    Public Interface IFilteredTexture

        ReadOnly Property IsMissingStorage As Boolean
        ReadOnly Property IsMainGame As Boolean
        ReadOnly Property PixelFormat As UPixelFormat
        ReadOnly Property PixelFormatName As String
        ReadOnly Property TextureType As TextureType
        ReadOnly Property TFC As String

    End Interface
End Namespace
