' Describes a two-channel format with two bytes per pixel and converts it to and from
' 4-byte-per-pixel data. PF_V8U8Info reports one-pixel blocks of two bytes and creates
' PF_V8U8Converter. The converter places the two channels in the middle bytes of each output
' pixel. Except on PS3, it also shifts each byte by 128 between a signed encoding and an offset
' unsigned one, and GetUnsignedByte and GetSignedByte undo each other.
Imports System.Linq
Imports System
Imports UPK.Utils.GameProfiles
Imports UPK.Utils.PackageProfiles

Namespace Images.Converters
Public Class PF_V8U8Info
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
            Return 2
        End Get
    End Property

    Public Overrides Function CreateConverter(profile As ITextureEncodingProfile) As IPixelFormatConverter
        Return New PF_V8U8Converter(profile, Me)
    End Function
End Class

Public Class PF_V8U8Converter
    Inherits PixelFormatConverterBase

    Public Sub New(profile As ITextureEncodingProfile, pixelFormatInfo As IPixelFormatInfo)
        MyBase.New(profile, pixelFormatInfo)
    End Sub

    Protected Overrides ReadOnly Property X360BlockSizeX As UInt32
        Get
            Return 64
        End Get
    End Property

    Protected Overrides ReadOnly Property X360BlockSizeY As UInt32
        Get
            ' The Xbox 360 tile for this format is 64 pixels wide and 32 tall.
            Return 32
        End Get
    End Property

    Protected Overrides Function GetIsPS3Encoded(profile As ITextureEncodingProfile) As Boolean
        Return profile.IsPS3_V8U8_Endcoded
    End Function

    ''' <summary>
    ''' Output is twice the input length. Each 2-byte pixel becomes 4 bytes, with 255 in the first
    ''' and last slots and the two converted channel bytes between them.
    ''' </summary>
    Protected Overrides Function ConvertToDDSImageData(imageData As Byte(), profile As ITextureEncodingProfile) As Byte()
        Dim dataLength = imageData.Count * 2
        Dim dds As Byte() = ByteArrays.Create(dataLength)

        ' `/` is floating division and the result is stored as Int32, so for an even length this
        ' is the pixel count.
        Dim halfDataLength As Int32 = imageData.Count / 2
        Dim dataLength2 = halfDataLength - 1
        For index As Int32 = 0 To dataLength2
            dds(index * 4 + 0) = 255
            dds(index * 4 + 1) = GetUnsignedByte(imageData(index * 2 + 0), profile)
            dds(index * 4 + 2) = GetUnsignedByte(imageData(index * 2 + 1), profile)
            dds(index * 4 + 3) = 255
        Next

        Return dds
    End Function

    ''' <summary>
    ''' Reads bytes 1 and 2 of each 4-byte pixel back into two channel bytes, which undoes
    ''' ConvertToDDSImageData. Bytes 0 and 3 are dropped.
    ''' </summary>
    Protected Overrides Function ConvertFromDDSImageData(imageData As Byte(), profile As ITextureEncodingProfile) As Byte()
        Dim [size] As Int32 = imageData.Count / 4

        Dim imageData2 As Byte() = ByteArrays.Create([size] * 2)

        Dim sizeMinusOne = [size] - 1
        For index As Int32 = 0 To sizeMinusOne
            imageData2(index * 2 + 0) = GetSignedByte(imageData(index * 4 + 1), profile)
            imageData2(index * 2 + 1) = GetSignedByte(imageData(index * 4 + 2), profile)
        Next

        Return imageData2
    End Function

    Protected Overrides Function ConvertToBGRAImageData(size As Coords, imageData As Byte(), profile As ITextureEncodingProfile) As Byte()
        Return ConvertToDDSImageData(imageData, profile)
    End Function

    ''' <summary>
    ''' Turns offset encoding back into two's complement. 128 becomes 0, 255 becomes 127, and 0
    ''' becomes 128 (0 − 128 = −128, then +256). On PS3 the byte is returned unchanged.
    ''' </summary>
    Private Shared Function GetSignedByte(imageDataByte As Byte, profile As ITextureEncodingProfile) As Byte
        If profile.Platform = Platforms.PS3 Then
            Return imageDataByte
        End If

        Dim newValue As Int32 = imageDataByte - 128

        If newValue < 0 Then
            newValue += 256
        End If

        Return newValue
    End Function

    ''' <summary>
    ''' Reads the byte as signed and adds 128. 0 stays 128, 127 becomes 255, and 200 becomes 200 −
    ''' 256 + 128 = 72. On PS3 the byte is returned unchanged.
    ''' </summary>
    Private Shared Function GetUnsignedByte(imageDataByte As Byte, profile As ITextureEncodingProfile) As Byte
        If profile.Platform = Platforms.PS3 Then
            Return imageDataByte
        End If

        Dim newValue As Int32 = imageDataByte

        If newValue > 127 Then
            newValue -= 256
        End If

        Return 128 + newValue
    End Function
End Class
End Namespace
