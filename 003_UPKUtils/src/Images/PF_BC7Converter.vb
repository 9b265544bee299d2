' Passes BC7 blocks straight through for DDS export and import, returning the input array itself.
' Decoding happens only in BGRA conversion.
Imports DDSConvert.Utils

Namespace Images

    Public Class PF_BC7Converter
        Implements IPixelFormatConverter

        Public Function ToDDSImageData(imageData As Byte()) As Byte() Implements IPixelFormatConverter.ToDDSImageData
            Return imageData
        End Function

        Public Function FromDDSImageData(imageData As Byte()) As Byte() Implements IPixelFormatConverter.FromDDSImageData
            Return imageData
        End Function

        Public Function ToBGRAImageData(sizeX As UInteger, sizeY As UInteger, imageData As Byte()) As Byte() Implements IPixelFormatConverter.ToBGRAImageData
            ' Calls DDSConvert with format code 7. Converting either size to Integer throws
            ' OverflowException above Integer.MaxValue.
            Return DDSConvert.Utils.DDSConvert.ConvertToBGRA(imageData, CType(sizeX, Integer), CType(sizeY, Integer), 7)
        End Function

    End Class
End Namespace
