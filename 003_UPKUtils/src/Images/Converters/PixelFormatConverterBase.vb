' Provides the shared pipeline behind each per-format converter. Reading runs DecodeImageData and
' then ConvertToBGRAImageData or ConvertToDDSImageData. Writing runs ConvertFromDDSImageData and
' then EncodeImageData, so the subclass always works on linear data. On Xbox 360 the data is
' untiled using the subclass's tile size and has each X360ReverseBytesSize-byte group reversed.
' PS4 data goes through Morton tiling, and PS3 data is reordered only when GetIsPS3Encoded returns
' true.
Imports System.Linq
Imports System
Imports UPK.Utils.GameProfiles
Imports UPK.Utils.PackageProfiles

Namespace Images.Converters
''' <summary>
''' Converts image data from and to BGRA and DDS
''' </summary>
Public MustInherit Class PixelFormatConverterBase
    Implements IPixelFormatConverter

    Private ReadOnly _pixelFormatInfo As IPixelFormatInfo
    Private ReadOnly _profile As ITextureEncodingProfile

    ''' <summary>
    ''' Tile size in pixels for Xbox 360 untiling. It is also the smallest row width that
    ''' GetDataSizeXY reports.
    ''' </summary>
    Protected MustOverride ReadOnly Property X360BlockSizeX As UInt32
    Protected MustOverride ReadOnly Property X360BlockSizeY As UInt32

    Protected MustOverride Function ConvertToBGRAImageData(size As Coords, imageData As Byte(), profile As ITextureEncodingProfile) As Byte()
    Protected MustOverride Function ConvertToDDSImageData(imageData As Byte(), profile As ITextureEncodingProfile) As Byte()
    Protected MustOverride Function ConvertFromDDSImageData(imageData As Byte(), profile As ITextureEncodingProfile) As Byte()

    Public Sub New(profile As ITextureEncodingProfile, pixelFormatInfo As IPixelFormatInfo)
        _profile = profile
        _pixelFormatInfo = pixelFormatInfo
    End Sub

    ''' <summary>
    ''' lastMipSize and submipIndex matter only on Xbox 360, where an image 16 pixels or less on a
    ''' side is read at an offset found by GetSubMipPos.
    ''' </summary>
    Public Function ToBGRAImageData(coords As Coords, lastMipSize As Coords, submipIndex As Int32, imageData As Byte()) As Byte() Implements IPixelFormatConverter.ToBGRAImageData
        Dim image = DecodeImageData(coords, lastMipSize, submipIndex, _profile, imageData)
        Return ConvertToBGRAImageData(coords, image, _profile)
    End Function

    Public Function ToDDSImageData(sizeX As UInt32, sizeY As UInt32, imageData As Byte()) As Byte() Implements IPixelFormatConverter.ToDDSImageData
        Dim size = New Coords(sizeX, sizeY)
        ' The image is passed as its own parent with index 0. On Xbox 360, an image 16 or less on
        ' a side is therefore read 16 pixels across, or down when it is wider than tall.
        Dim image = DecodeImageData(size, size, 0, _profile, imageData)

        Return ConvertToDDSImageData(image, _profile)
    End Function

    Public Function FromDDSImageData(size As Coords, imageData As Byte()) As Byte() Implements IPixelFormatConverter.FromDDSImageData
        Dim outImage = ConvertFromDDSImageData(imageData, _profile)

        ' No parent buffer is passed, so on Xbox 360 a new tile-aligned buffer is allocated.
        Return EncodeImageData(size, size, 0, _profile, outImage, Nothing, Nothing)
    End Function

    Public Function ChildMipFromDDSImageData(size As Coords, parentSize As Coords, submipIndex As Int32, imageData As Byte(), parentImageData As Byte(), maxDataSize As Int32?) As Byte() Implements IPixelFormatConverter.ChildMipFromDDSImageData
        ' Other platforms throw here, before any conversion is done.
        If _profile.Platform <> Platforms.XBox360 Then Throw New InvalidOperationException(String.Format("Child mip not supported for platform {0}", _profile.Platform))
        Dim outImage = ConvertFromDDSImageData(imageData, _profile)

        ' The parent's tiled bytes are written in place and returned. maxDataSize applies only
        ' when a new buffer has to be allocated.
        Return EncodeImageData(size, parentSize, submipIndex, _profile, outImage, parentImageData, maxDataSize)
    End Function

    ''' <summary>
    ''' On Xbox 360 the size is derived from the data length. For G8 at width 100 with 16384 bytes,
    ''' the width rounds up to 128, and 16384 \ 128 gives 128 rows.
    ''' </summary>
    Public Function GetDataSizeXY(sizeX As UInt32, sizeY As UInt32, imageData As Byte()) As Coords Implements IPixelFormatConverter.GetDataSizeXY
        If _profile.Platform <> Platforms.XBox360 Then Return New Coords(sizeX, sizeY)

        Dim blockCount = imageData.Length \ _pixelFormatInfo.BlockDataSize

        Dim rowPixelCount As Int32
        If sizeX < X360BlockSizeX Then
            'quick fix for cubemap faces, where the coords contain the size without alignment
            rowPixelCount = X360BlockSizeX
        Else
            rowPixelCount = Numerics.RoundMultipleUp(CInt(sizeX), CInt(X360BlockSizeX))
        End If

        Dim rowBlockCount = rowPixelCount \ _pixelFormatInfo.BlockSizeX

        ' Integer division drops a partial last row of blocks.
        Dim rowCount = (blockCount \ rowBlockCount) * _pixelFormatInfo.BlockSizeY

        Dim newSizeX = rowPixelCount
        Dim newSizeY = rowCount

        Dim coords = New Coords(newSizeX, newSizeY)

        Return coords
    End Function

    Protected Overridable Function GetIsPS3Encoded(profile As ITextureEncodingProfile) As Boolean
        Return False
    End Function

    Protected Overridable ReadOnly Property X360ReverseBytesSize As Int16
        Get
            Return 2
        End Get
    End Property

    Private Function DecodeImageData(size As Coords, lastMipSize As Coords, submipIndex As Int32, profile As ITextureEncodingProfile, imageData As Byte()) As Byte()
        Select Case _profile.Platform
            Case Platforms.XBox360
                Dim untiledImageData = XBox360Decoder.Decode(imageData, size, lastMipSize, submipIndex, New Coords(X360BlockSizeX, X360BlockSizeY), _pixelFormatInfo)

                ' Untiling comes before the byte reversal here, and EncodeImageData does the two
                ' steps in the reverse order, so the pair round-trips.
                Return ReverseBytes(untiledImageData, X360ReverseBytesSize)
            Case Platforms.PS4
                Return PS4Decoder.Decode(imageData, size, _pixelFormatInfo)
            Case Platforms.PS3
                If GetIsPS3Encoded(profile) Then
                    Return PS3Decoder.Decode(imageData, size, _pixelFormatInfo.BlockDataSize)
                Else
                    Return imageData
                End If
            Case Else
                Return imageData
        End Select
    End Function

    Private Function EncodeImageData(size As Coords, parentSize As Coords, submipIndex As Int32, profile As ITextureEncodingProfile, imageData As Byte(), parentImageData As Byte(), maxDataSize As Int32?) As Byte()
        Select Case _profile.Platform
            Case Platforms.XBox360
                Dim reversedImageData = ReverseBytes(imageData, X360ReverseBytesSize)
                Return XBox360Decoder.Encode(reversedImageData, parentImageData, size, parentSize, submipIndex, New Coords(X360BlockSizeX, X360BlockSizeY), _pixelFormatInfo, maxDataSize)
            Case Platforms.PS4
                Return PS4Decoder.Encode(imageData, size, _pixelFormatInfo)
            Case Platforms.PS3
                If GetIsPS3Encoded(profile) Then
                    Return PS3Decoder.Encode(imageData, size, _pixelFormatInfo.BlockDataSize)
                Else
                    Return imageData
                End If
            Case Else
                Return imageData
        End Select
    End Function

    Private Function ReverseBytes(imageData As Byte(), reverseBytesSize As Int32) As Byte()
        ' Single-byte formats are returned as the same array, with nothing reversed.
        If _pixelFormatInfo.BlockDataSize = 1 Then Return imageData

        Dim targetImageData = ByteArrays.Create(imageData.Length)

        Dim blockSize = reverseBytesSize * 2
        ' Each chunk of 2·reverseBytesSize bytes is treated as two groups, and each group is
        ' reversed. With size 2, bytes A B C D become B A D C.
        Dim pairCount = CInt(imageData.Length / blockSize) - 1
        For index = 0 To pairCount
            Dim blockStart = index * blockSize

            Dim part1 = imageData.Skip(blockStart).Take(reverseBytesSize).Reverse().ToArray()
            Dim part2 = imageData.Skip(blockStart + reverseBytesSize).Take(reverseBytesSize).Reverse().ToArray()

            For i2 = 0 To reverseBytesSize - 1
                targetImageData(blockStart + i2) = part1(i2)
                targetImageData(blockStart + i2 + reverseBytesSize) = part2(i2)
            Next
        Next

        Return targetImageData
    End Function

    ''' <summary>
    ''' Only Xbox 360 returns true, for sizes of 16 or less on either side. This is the same
    ''' threshold at which XBox360Decoder.Process applies a sub-mip offset.
    ''' </summary>
    Public Function GetIsLastStorageMip(sizeX As UInt32, sizeY As UInt32) As Boolean Implements IPixelFormatConverter.GetIsLastStorageMip
        If _profile.Platform <> Platforms.XBox360 Then Return False

        Return sizeX <= 16 OrElse sizeY <= 16
    End Function
End Class
End Namespace
