' Expands one-byte grey pixels to four-byte BGRA and back. Expansion copies each grey byte into
' blue, green and red and sets alpha to 255. The reverse keeps only each pixel's blue byte. BGRA
' conversion performs the same expansion, taking the pixel count from the data length rather than
' from sizeX and sizeY.
Imports System.IO

Namespace Images
    Public Class PF_G8Converter
        Implements IPixelFormatConverter

        Public Function ToDDSImageData(imageData As Byte()) As Byte() Implements IPixelFormatConverter.ToDDSImageData
            ' This counts pixels across the whole image, not one row: a 4x4 texture gives 16 input
            ' bytes and 64 output bytes.
            Dim texture_width As Int32 = imageData.Count()
            Dim bgra_buffer_len As Int32 = texture_width * 4
            Dim bgra_buffer As Byte() = ByteArrays.Create(bgra_buffer_len)

            Dim i As Integer = 0
            While i < texture_width

                ' G8
                bgra_buffer(i * 4 + 0) = imageData(i)
                bgra_buffer(i * 4 + 1) = imageData(i)
                bgra_buffer(i * 4 + 2) = imageData(i)
                bgra_buffer(i * 4 + 3) = 255

                i += 1
            End While

            Return bgra_buffer
        End Function

        Public Function FromDDSImageData(imageData As Byte()) As Byte() Implements IPixelFormatConverter.FromDDSImageData
            ' Expects four bytes per pixel. Since / is floating division and CInt rounds half to
            ' even, a 10-byte input yields 2 pixels.
            Dim texture_width As Int32 = CInt(imageData.Count() / 4)
            Dim buffer_len As Int32 = texture_width
            Dim buffer As Byte() = ByteArrays.Create(buffer_len)

            Dim i As Integer = 0
            While i < texture_width

                ' G8
                buffer(i) = imageData(i * 4 + 0)

                i += 1
            End While

            Return buffer
        End Function

        Public Function ToBGRAImageData(sizeX As UInt32, sizeY As UInt32, imageData As Byte()) As Byte() Implements IPixelFormatConverter.ToBGRAImageData
            Return Me.ToDDSImageData(imageData)
        End Function

    End Class
End Namespace
