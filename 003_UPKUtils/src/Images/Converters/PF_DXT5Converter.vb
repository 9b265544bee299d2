' Describes a format of 4×4 blocks with 16 data bytes each, plus a converter that keeps DDS data
' unchanged both ways and decodes to BGRA through DDSConvert.ConvertToBGRA, with a 128×128 Xbox
' 360 block size.
Namespace Images.Converters
Public Class PF_DXT5Info
    Inherits PixelFormatInfoBase
    Public Overrides ReadOnly Property BlockSizeX As Integer
        Get
            Return 4
        End Get
    End Property
    Public Overrides ReadOnly Property BlockSizeY As Integer
        Get
            Return 4
        End Get
    End Property
    ''' <summary>
    ''' At 16 bytes per 4×4 block, a 1024×1024 image needs 256×256 blocks, or 1048576 bytes.
    ''' </summary>
    Public Overrides ReadOnly Property BlockDataSize As Integer
        Get
            Return 16
        End Get
    End Property
    Public Overrides Function CreateConverter(profile As PackageProfiles.ITextureEncodingProfile) As IPixelFormatConverter
        Return New PF_DXT5Converter(profile, Me)
    End Function
End Class

Public Class PF_DXT5Converter
    Inherits PixelFormatConverterBase
    Sub New(profile As PackageProfiles.ITextureEncodingProfile, pixelFormatInfo As IPixelFormatInfo)
        MyBase.New(profile, pixelFormatInfo)
    End Sub
    ''' <summary>
    ''' Xbox 360 block size of 128×128 pixels, as used by PixelFormatConverterBase.
    ''' </summary>
    Protected Overrides ReadOnly Property X360BlockSizeX As UInteger
        Get
            Return 128
        End Get
    End Property
    Protected Overrides ReadOnly Property X360BlockSizeY As UInteger
        Get
            Return 128
        End Get
    End Property
    ''' <summary>
    ''' Both DDS conversions return their argument unchanged and uncopied.
    ''' </summary>
    Protected Overrides Function ConvertToDDSImageData(imageData() As Byte, profile As PackageProfiles.ITextureEncodingProfile) As Byte()
        Return imageData
    End Function
    Protected Overrides Function ConvertFromDDSImageData(imageData() As Byte, profile As PackageProfiles.ITextureEncodingProfile) As Byte()
        Return imageData
    End Function
    Protected Overrides Function ConvertToBGRAImageData(size As Coords, imageData() As Byte, profile As PackageProfiles.ITextureEncodingProfile) As Byte()
        ' Supplies the constant 3, unique to this converter among those here that call
        ' ConvertToBGRA, with the width and height from size.
        Return DDSConvert.Utils.DDSConvert.ConvertToBGRA(imageData, size.X, size.Y, 3)
    End Function
End Class
End Namespace
