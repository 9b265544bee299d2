' Describes an 8-bit single-channel pixel format and converts it to and from 4-byte-per-pixel
' data. PF_G8Info reports one-pixel blocks of one byte and creates PF_G8Converter. The converter
' leaves platform untiling to its base class and only expands or collapses the channel bytes.
Imports System.Linq
Imports System
Imports UPK.Utils.PackageProfiles

Namespace Images.Converters
Public Class PF_G8Info
    Inherits PixelFormatInfoBase

    Public Overrides ReadOnly Property BlockSizeX As Int32
        Get
            Return 1
        End Get
    End Property

    Public Overrides ReadOnly Property BlockSizeY As Int32
        Get
            Return 1
        End Get
    End Property

    Public Overrides ReadOnly Property BlockDataSize As Int32
        Get
            Return 1
        End Get
    End Property

    Public Overrides Function CreateConverter(profile As ITextureEncodingProfile) As IPixelFormatConverter
        Return New PF_G8Converter(profile, Me)
    End Function
End Class

Public Class PF_G8Converter
    Inherits PixelFormatConverterBase

    Public Sub New(profile As ITextureEncodingProfile, pixelFormatInfo As IPixelFormatInfo)
        MyBase.New(profile, pixelFormatInfo)
    End Sub

    ''' <summary>
    ''' The Xbox 360 tile is 64 by 64 pixels for this format, and the base class uses it for
    ''' untiling.
    ''' </summary>
    Protected Overrides ReadOnly Property X360BlockSizeX As UInt32
        Get
            Return 64
        End Get
    End Property

    Protected Overrides ReadOnly Property X360BlockSizeY As UInt32
        Get
            Return 64
        End Get
    End Property

    ''' <summary>
    ''' PS3 data in this format is reordered only when the profile flag is set.
    ''' </summary>
    Protected Overrides Function GetIsPS3Encoded(profile As ITextureEncodingProfile) As Boolean
        Return profile.IsPS3_G8_Endcoded
    End Function

    ''' <summary>
    ''' Each source byte becomes four output bytes. The value fills the first three slots and the
    ''' fourth is 255, so the input {10, 200} yields {10,10,10,255, 200,200,200,255}.
    ''' </summary>
    Protected Overrides Function ConvertToDDSImageData(imageData As Byte(), profile As ITextureEncodingProfile) As Byte()
        Dim dataLength = imageData.Count * 4
        Dim dds As Byte() = ByteArrays.Create(dataLength)

        Dim dataLength2 = imageData.Count - 1
        For index As Int32 = 0 To dataLength2
            dds(index * 4 + 0) = imageData(index)
            dds(index * 4 + 1) = imageData(index)
            dds(index * 4 + 2) = imageData(index)

            dds(index * 4 + 3) = 255
        Next

        Return dds
    End Function

    ''' <summary>
    ''' Keeps only the first byte of every 4-byte pixel and discards the other three, which undoes
    ''' the expansion above.
    ''' </summary>
    Protected Overrides Function ConvertFromDDSImageData(imageData As Byte(), profile As ITextureEncodingProfile) As Byte()
        Dim [size] As Int32 = imageData.Count / 4

        Dim imageData2 As Byte() = ByteArrays.Create([size])

        Dim sizeMinusOne = [size] - 1
        For index As Int32 = 0 To sizeMinusOne
            imageData2(index) = imageData(index * 4)
        Next

        Return imageData2
    End Function

    ''' <summary>
    ''' BGRA output is built by the same expansion as the DDS path.
    ''' </summary>
    Protected Overrides Function ConvertToBGRAImageData(size As Coords, imageData As Byte(), profile As ITextureEncodingProfile) As Byte()
        Return ConvertToDDSImageData(imageData, profile)
    End Function
End Class
End Namespace
