' Base class for pixel format descriptors. Subclasses supply the block width, height and byte
' size, and the base derives data sizes and builds DDS mip chains from them. GetDDSMip takes the
' previous level and a candidate next level, and returns the candidate when it is usable.
' Otherwise it builds a half-size level by point-sampling blocks through GetDDSHalfSizeMip.
Imports System.Linq
Imports System
Imports UPK.Utils.PackageProfiles

Namespace Images.Converters
Public MustInherit Class PixelFormatInfoBase
    Implements IPixelFormatInfo

    ''' <summary>
    ''' Built on the first read of BlockSize and reused afterwards.
    ''' </summary>
    Private _blockSize As Coords

    Protected Sub New()

    End Sub

    Public MustOverride ReadOnly Property BlockSizeX As Int32 Implements IPixelFormatInfo.BlockSizeX
    Public MustOverride ReadOnly Property BlockSizeY As Int32 Implements IPixelFormatInfo.BlockSizeY
    Public ReadOnly Property BlockSize As Coords Implements IPixelFormatInfo.BlockSize
        Get
            If _blockSize Is Nothing Then
                _blockSize = New Coords(BlockSizeX, BlockSizeY)
            End If
            Return _blockSize
        End Get
    End Property
    Public MustOverride ReadOnly Property BlockDataSize As Int32 Implements IPixelFormatInfo.BlockDataSize
    Public Function GetImageDataSize(size As Coords) As Int32 Implements IPixelFormatInfo.GetImageDataSize
        ' Integer division drops partial blocks, so a 10x10 image in 4x4 blocks of 8 bytes counts
        ' 2·2·8 = 32 bytes.
        Return (size.X \ BlockSizeX) * (size.Y \ BlockSizeY) * BlockDataSize
    End Function
    Public MustOverride Function CreateConverter(profile As ITextureEncodingProfile) As IPixelFormatConverter Implements IPixelFormatInfo.CreateConverter

    Public Function GetDDSMip(previousMipMap As IDDSFileMip, mipmap As IDDSFileMip) As IDDSFileMip Implements IPixelFormatInfo.GetDDSMip
        ' With no previous level, the candidate is returned unchanged, even when it is Nothing.
        If previousMipMap Is Nothing Then
            Return mipmap
        End If

        ' A candidate at least one block wide and one block tall is accepted as is.
        If mipmap IsNot Nothing AndAlso mipmap.SizeX >= BlockSizeX AndAlso mipmap.SizeY >= BlockSizeY Then
            Return mipmap
        End If

        ' A previous level that is already a single block is repeated instead of being shrunk
        ' further.
        If previousMipMap.SizeX = BlockSizeX AndAlso previousMipMap.SizeY = BlockSizeY Then
            Return previousMipMap
        End If

        Dim sizeX As UInt32 = 0
        Dim sizeY As UInt32 = 0
        Dim outputImageData As Byte() = Nothing
        Dim dataSize As Int32 = 0

        ' Each side is halved but never drops below one block. With 4x4 blocks, an 8x4 level is
        ' followed by 4x4.
        sizeX = Math.Max(previousMipMap.SizeX \ 2, BlockSizeX)
        sizeY = Math.Max(previousMipMap.SizeY \ 2, BlockSizeY)
        outputImageData = GetDDSHalfSizeMip(previousMipMap, sizeX, sizeY)
        dataSize = outputImageData.Length

        Return New DDSFileMip(sizeX, sizeY, outputImageData, dataSize)
    End Function

    ''' <summary>
    ''' Output block (row, col) is copied from input block (2 row, 2 col): for a 16x16 DXT1, the
    ''' 8x8 level takes blocks 0, 2, 8 and 10. Throws when the previous data is too short for the
    ''' requested size.
    ''' </summary>
    Private Function GetDDSHalfSizeMip(previousMip As IDDSFileMip, outputSizeX As UInt32, outputSizeY As UInt32) As Byte()
        Dim outputImageData = New Byte() {}
        Dim blockPixelCount = BlockSizeX * BlockSizeY
        Dim outputBlockCount = (outputSizeX * outputSizeY) \ blockPixelCount
        Dim outputBlockCount2 = outputBlockCount - 1
        Dim outputBlocksPerRow = outputSizeX \ BlockSizeX
        Dim inputBlocksPerRow = previousMip.SizeX \ BlockSizeX
        For index As Int32 = 0 To outputBlockCount2
            Dim outputOffset = (2 * (index \ outputBlocksPerRow) * inputBlocksPerRow + 2 * (index Mod outputBlocksPerRow)) * BlockDataSize

            Dim part1 = previousMip.RawImageData.Skip(outputOffset).Take(BlockDataSize)
            outputImageData = outputImageData.Concat(part1).ToArray()
        Next

        Dim expectedImageDataSize = GetImageDataSize(New Coords(outputSizeX, outputSizeY))

        If outputImageData.Length <> expectedImageDataSize Then
            Throw New InvalidOperationException(String.Format("Mipmap generation failed for {0}x{1}. Exptected size {2}, actual size {3}", outputSizeX, outputSizeY, expectedImageDataSize, outputImageData.Count))
        End If

        Return outputImageData.ToArray()
    End Function
End Class
End Namespace
