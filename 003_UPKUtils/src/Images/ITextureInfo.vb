Namespace Images
    ''' <summary>
    ''' Size, mip count and pixel format of a texture, shared by package textures and DDS files so
    ''' one can be checked against the other.
    ''' </summary>
    Public Interface ITextureInfo

#Region "Properties"
        ReadOnly Property SizeX As UInteger
        ReadOnly Property SizeY As UInteger
        ReadOnly Property MipCount As Integer
        ReadOnly Property PixelFormat As Adapters.Objects.Textures.UPixelFormat
        ReadOnly Property PixelFormatName As String
        ReadOnly Property IsUITexture As Boolean
#End Region

    End Interface
End Namespace
