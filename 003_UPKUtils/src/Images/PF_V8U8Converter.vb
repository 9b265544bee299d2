' Converts two-byte V8U8 pixels to four-byte BGRA and back. Expansion sets blue and alpha to 255,
' puts V in green and U in red, and moves each channel from signed to offset-binary. The reverse
' reads green and red back through the inverse mapping and drops blue and alpha. BGRA conversion
' reuses the expansion, taking the pixel count from the data length rather than from the sizes.
Imports System.IO

Namespace Images
    Public Class PF_V8U8Converter
        Implements IPixelFormatConverter

        Public Function ToDDSImageData(imageData As Byte()) As Byte() Implements IPixelFormatConverter.ToDDSImageData
            Dim texture_width As Int32 = imageData.Count()
            ' Despite their names, texture_height is the pixel count and texture_width the byte
            ' count. Eight input bytes give 4 pixels and a 16-byte buffer.
            Dim texture_height As Int32 = CInt(imageData.Count() / 2)
            Dim bgra_buffer_len As Int32 = texture_width * 2
            Dim bgra_buffer As Byte() = ByteArrays.Create(bgra_buffer_len)

            For y As Integer = 0 To texture_height - 1

                ' V8U8
                bgra_buffer(y * 4 + 0) = 255
                ' Signed bytes become offset-binary: 0 gives 128, 127 gives 255, 128 (read as
                ' -128) gives 0, and 255 (read as -1) gives 127.
                bgra_buffer(y * 4 + 1) = PF_V8U8Converter.GetUnsignedByte(imageData(y * 2 + 0))
                bgra_buffer(y * 4 + 2) = PF_V8U8Converter.GetUnsignedByte(imageData(y * 2 + 1))
                bgra_buffer(y * 4 + 3) = 255

            Next

            Return bgra_buffer
        End Function

        Public Function FromDDSImageData(imageData As Byte()) As Byte() Implements IPixelFormatConverter.FromDDSImageData
            ' Four bytes per pixel in, two out: 16 input bytes give 4 pixels and an 8-byte buffer.
            Dim texture_height As Int32 = CInt(imageData.Count() / 4)
            Dim buffer_len As Int32 = texture_height * 2
            Dim buffer As Byte() = ByteArrays.Create(buffer_len)

            For y As Integer = 0 To texture_height - 1

                ' V8U8
                buffer(y * 2 + 0) = PF_V8U8Converter.GetSignedByte(imageData(y * 4 + 1))
                buffer(y * 2 + 1) = PF_V8U8Converter.GetSignedByte(imageData(y * 4 + 2))

            Next

            Return buffer
        End Function

        Public Function ToBGRAImageData(sizeX As UInt32, sizeY As UInt32, imageData As Byte()) As Byte() Implements IPixelFormatConverter.ToBGRAImageData
            Return Me.ToDDSImageData(imageData)
        End Function

        ''' <summary>
        ''' The inverse of GetUnsignedByte: 128 gives 0, 255 gives 127, 0 gives 128 after wrapping
        ''' from -128, and 127 gives 255.
        ''' </summary>
        Private Shared Function GetSignedByte(imageDataByte As Byte) As Byte
            Dim tmp As Integer = imageDataByte - 128
            If tmp < 0 Then
                tmp += 256
            End If

            Return CType(tmp, Byte)
        End Function

        ''' <summary>
        ''' Reads the byte as signed two's complement, then adds 128 so that -128..127 maps onto
        ''' 0..255.
        ''' </summary>
        Private Shared Function GetUnsignedByte(imageDataByte As Byte) As Byte
            Dim tmp As Integer = imageDataByte
            If tmp > 127 Then
                tmp -= 256
            End If

            Return CType(128 + tmp, Byte)
        End Function

    End Class
End Namespace
