' Converts between linear block order and a layout of tiles, each holding 8x8 blocks stored in
' Morton (Z) order. Decode and Encode share Process, which walks the tiles row by row. For each of
' the 64 slots in a tile, it copies one block between the tiled cursor i2 and the linear offset t.
' GetMortonIndex supplies the order inside a tile.
Imports System

Namespace Images.Converters
Public Class PS4Decoder
    Public Shared Function Decode(imageData As Byte(), size As Coords, pixelFormatInfo As IPixelFormatInfo) As Byte()
        Return Process(imageData, size, pixelFormatInfo, False)
    End Function

    Public Shared Function Encode(imageData As Byte(), size As Coords, pixelFormatInfo As IPixelFormatInfo) As Byte()
        Return Process(imageData, size, pixelFormatInfo, True)
    End Function

    Public Shared Function Process(imageData As Byte(), size As Coords, pixelFormatInfo As IPixelFormatInfo, isEncoding As Boolean) As Byte()
        ' The tile grid is rounded up, so 20x12 blocks need 3x2 tiles. The output is sized for
        ' whole tiles in both directions, so decoded output can be longer than the linear image.
        Dim blocks = size \ pixelFormatInfo.BlockSize
        Dim x = (blocks.X + 7) \ 8 'round up to 8
        Dim y = (blocks.Y + 7) \ 8 'round up to 8
        Dim output = ByteArrays.Create(x * y * 64 * pixelFormatInfo.BlockDataSize)

        Dim i2 = 0

        Dim y2 = y - 1
        For v2 = 0 To y2
            Dim x2 = x - 1
            For u2 = 0 To x2
                Dim t2 = 0
                While t2 < 64
                    Dim morton = GetMortonIndex(t2, 8, 8)
                    Dim u3 = morton Mod 8
                    Dim v3 = morton \ 8

                    'get coords of toBlock
                    Dim x1 = (u2 * 8) + u3
                    Dim y1 = (v2 * 8) + v3

                    'if within range of maxBlocks
                    If x1 < blocks.X AndAlso y1 < blocks.Y Then
                        'Toblock
                        Dim [to] = (y1 * blocks.X) + x1

                        'Multiply by pixelBytes to get real array coordinates
                        Dim t = pixelFormatInfo.BlockDataSize * ([to])

                        If isEncoding Then
                            Array.Copy(imageData, t, output, i2, pixelFormatInfo.BlockDataSize)
                        Else
                            Array.Copy(imageData, i2, output, t, pixelFormatInfo.BlockDataSize)
                        End If
                    End If

                    ' The tiled cursor advances for every slot, including slots outside the image,
                    ' so each tile always takes 64 blocks.
                    i2 += pixelFormatInfo.BlockDataSize
                    t2 += 1
                End While
            Next
        Next

        Return output
    End Function

    ''' <summary>
    ''' Splits the bits of t alternately between x and y until both axes are used up, then returns
    ''' y·sx + x. For an 8x8 tile, t = 5 gives (3, 0) and returns 3, and t = 2 gives (0, 1) and
    ''' returns 8.
    ''' </summary>
    Private Shared Function GetMortonIndex(t As Int32, sx As Int32, sy As Int32) As Int32
        Dim x = 1
        Dim y = 1
        Dim i = t
        Dim sx1 = sx
        Dim sy1 = sy
        Dim shiftX = 0
        Dim shiftY = 0
        While sx1 > 1 OrElse sy1 > 1
            If sx1 > 1 Then
                shiftX += x * (i And 1)
                i >>= 1
                x <<= 1
                sx1 >>= 1
            End If
            If sy1 > 1 Then
                shiftY += y * (i And 1)
                i >>= 1
                y <<= 1
                sy1 >>= 1
            End If
        End While
        Return shiftY * sx + shiftX
    End Function
End Class
End Namespace
