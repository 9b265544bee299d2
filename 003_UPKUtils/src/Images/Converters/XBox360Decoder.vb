' Converts between linear block order and the Xbox 360 tiled texture layout, including small mips
' that sit at an offset inside a parent tile. Decode and Encode both run Process, which visits
' each visible block in row order. It finds the block's tiled position with GetXbox360TiledOffset
' and copies the block in the direction set by isEncoding. For images 16 or less on a side,
' GetSubMipPos supplies the offset. Encode writes into the parent buffer when one is given, so
' successive sub-mips build up in one array.
Imports System
Imports System.Diagnostics

Namespace Images.Converters
Public Class XBox360Decoder
    Public Shared Function Decode(imageData As Byte(), size As Coords, parentSize As Coords, submipIndex As Int32, x360BlockSize As Coords, pixelFormatInfo As IPixelFormatInfo) As Byte()
        ' The output holds only the unpadded image, so tile padding is not kept.
        Dim output = ByteArrays.Create(pixelFormatInfo.GetImageDataSize(size))
        Process(imageData, output, size, parentSize, submipIndex, x360BlockSize, pixelFormatInfo, False)
        Return output
    End Function

    Public Shared Function Encode(imageData As Byte(), parentImageData As Byte(), size As Coords, parentSize As Coords, submipIndex As Int32, x360BlockSize As Coords, pixelFormatInfo As IPixelFormatInfo, maxDataSize As Int32?) As Byte()
        ' When the caller passes a parent buffer, it is written into directly and returned.
        Dim output = parentImageData

        If output Is Nothing Then
            Dim sizeAligned = size.RoundMultipleUp(x360BlockSize)
            Dim outputSize = pixelFormatInfo.GetImageDataSize(sizeAligned)

            ' When the aligned size is over maxDataSize, the buffer is cut short, and
            ' SafeArrayCopy skips blocks whose tiled position lies past its end.
            If maxDataSize.HasValue AndAlso outputSize > maxDataSize.Value Then outputSize = maxDataSize.Value
            output = ByteArrays.Create(outputSize)
        End If

        Process(imageData, output, size, parentSize, submipIndex, x360BlockSize, pixelFormatInfo, True)

        Return output
    End Function

    Public Shared Sub Process(source As Byte(), destination As Byte(), size As Coords, parentSize As Coords, submipIndex As Int32, x360BlockSize As Coords, pixelFormatInfo As IPixelFormatInfo, isEncoding As Boolean)
        ' blockCount uses the tile-aligned width for the address math, while publicBlockCount
        ' counts only the visible blocks that are copied.
        Dim blockCount As Coords = size.Align(x360BlockSize) \ pixelFormatInfo.BlockSize
        Dim publicBlockCount As Coords = size \ pixelFormatInfo.BlockSize
        Dim offset As Coords = New Coords(0, 0)

        ' Images 16 pixels or less on a side lie inside a parent tile, so block coordinates are
        ' shifted by the sub-mip position within parentSize.
        If size.X <= 16 OrElse size.Y <= 16 Then
            offset = GetSubMipPos(parentSize, submipIndex) \ pixelFormatInfo.BlockSize
        End If

        ' The log2 of the bytes per block, for example 3 for 8-byte blocks, which feeds the tiling
        ' formula.
        Dim bytesPerLog = CInt(Math.Log2(pixelFormatInfo.BlockDataSize))

        Dim y = 0

        While y < publicBlockCount.Y
            Dim x = 0

            While x < publicBlockCount.X
                ' The tiled offset is counted in blocks and scaled to bytes here. The linear index
                ' does not include the sub-mip offset.
                Dim sourceIndex As Int32 = GetXbox360TiledOffset(x + offset.X, y + offset.Y, blockCount.X, bytesPerLog) * pixelFormatInfo.BlockDataSize
                Dim writeIndex As Int32 = ((y * publicBlockCount.X) + x) * pixelFormatInfo.BlockDataSize

                If isEncoding Then
                    SafeArrayCopy(source, writeIndex, destination, sourceIndex, pixelFormatInfo.BlockDataSize)
                Else
                    SafeArrayCopy(source, sourceIndex, destination, writeIndex, pixelFormatInfo.BlockDataSize)
                End If
                x += 1
            End While

            y += 1
        End While
    End Sub

    Private Shared Sub SafeArrayCopy(source As Byte(), sourceOffset As Int32, destination As Byte(), destinationOffset As Int32, dataSize As Int32)
        ' A block that would read or write past either array is skipped rather than raising an
        ' error.
        If sourceOffset + dataSize > source.Length OrElse destinationOffset + dataSize > destination.Length Then Return
        Array.Copy(source, sourceOffset, destination, destinationOffset, dataSize)
    End Sub

    Private Shared Function GetXbox360TiledOffset(x As Int32, y As Int32, width As Int32, logBpb As Int32) As Int32
        ' Builds an offset from the position in 32-block-wide macro tiles and within a micro tile,
        ' rearranges address bits, and shifts right by logBpb to get a block index. With 1-byte
        ' blocks, (1,0) maps to 1, (0,1) to 16 and (8,0) to 64.
        Dim alignedWidth = Numerics.Align(width, 32)
        Dim macro = ((x >> 5) + (y >> 5) * (alignedWidth >> 5)) << (logBpb + 7)

        Dim micro = ((x And 7) + ((y And 14) << 2)) << logBpb

        Dim offset = macro + ((micro And (-16)) << 1) + (micro And 15) + ((y And 1) << 4)

        Return (((offset And (-512)) << 3) + ((y And 16) << 7) + ((offset And 448) << 2) + (((((y And 8) >> 2) + (x >> 3)) And 3) << 6) + (offset And 63)) >> logBpb
    End Function

    ''' <summary>
    ''' Indices 0 to 2 step along the first row at 16, 8 and 4 pixels. Later indices step down at
    ''' lastMipMax/2, /4 and so on, so a 32x32 parent at index 3 gives (0,16). For a parent wider
    ''' than tall, the result is passed through Swap.
    ''' </summary>
    Public Shared Function GetSubMipPos(lastMipSize As Coords, subMipIndex As Int32) As Coords
        Dim pos As Coords = Nothing

        If subMipIndex <= 2 Then
            Dim divider = CInt(Math.Pow(2, subMipIndex))
            Dim rowX = 16 \ divider
            pos = New Coords(rowX, 0)
        Else
            Dim lastMipMax = Math.Max(lastMipSize.X, lastMipSize.Y)
            Dim divider = CInt(Math.Pow(2, subMipIndex - 2))
            Dim rowY = lastMipMax \ divider
            pos = New Coords(0, rowY)
        End If

        Return If(lastMipSize.X > lastMipSize.Y, pos.Swap(), pos)
    End Function
End Class
End Namespace
