' Describes a format stored one pixel per 4-byte block, plus a converter for it whose three
' conversions hand the image bytes back untouched.
Namespace Images.Converters
Public Class PF_A8R8G8B8Info
    Inherits PixelFormatInfoBase
    ''' <summary>
    ''' With 1×1 blocks of 4 bytes, a 256×256 image takes 256×256×4 = 262144 bytes.
    ''' </summary>
    Public Overrides ReadOnly Property BlockSizeX As Integer
        Get
            Return 1
        End Get
    End Property
    Public Overrides ReadOnly Property BlockSizeY As Integer
        Get
            Return 1
        End Get
    End Property
    Public Overrides ReadOnly Property BlockDataSize As Integer
        Get
            Return 4
        End Get
    End Property
    Public Overrides Function CreateConverter(profile As PackageProfiles.ITextureEncodingProfile) As IPixelFormatConverter
        Return New PF_A8R8G8B8Converter(profile, Me)
    End Function
End Class

Public Class PF_A8R8G8B8Converter
    Inherits PixelFormatConverterBase
    Sub New(profile As PackageProfiles.ITextureEncodingProfile, pixelFormatInfo As IPixelFormatInfo)
        MyBase.New(profile, pixelFormatInfo)
    End Sub
    ''' <summary>
    ''' Xbox 360 block size of 32×32 and a byte-reverse size of 4, both read by
    ''' PixelFormatConverterBase.
    ''' </summary>
    Protected Overrides ReadOnly Property X360BlockSizeX As UInteger
        Get
            Return 32
        End Get
    End Property
    Protected Overrides ReadOnly Property X360BlockSizeY As UInteger
        Get
            Return 32
        End Get
    End Property
    Protected Overrides ReadOnly Property X360ReverseBytesSize As Short
        Get
            Return 4
        End Get
    End Property
    ''' <summary>
    ''' Whether data counts as PS3 encoded comes from the profile flag, not from this class.
    ''' </summary>
    Protected Overrides Function GetIsPS3Encoded(profile As PackageProfiles.ITextureEncodingProfile) As Boolean
        Return profile.IsPS3_A8R8G8B8_Endcoded
    End Function

    ''' <summary>
    ''' Each conversion returns the same array it receives, with no copy, so changing the result
    ''' changes the input.
    ''' </summary>
    Protected Overrides Function ConvertToDDSImageData(imageData() As Byte, profile As PackageProfiles.ITextureEncodingProfile) As Byte()
        Return imageData
    End Function
    Protected Overrides Function ConvertFromDDSImageData(imageData() As Byte, profile As PackageProfiles.ITextureEncodingProfile) As Byte()
        Return imageData
    End Function
    Protected Overrides Function ConvertToBGRAImageData(size As Coords, imageData() As Byte, profile As PackageProfiles.ITextureEncodingProfile) As Byte()
        Return imageData
    End Function
End Class
End Namespace
