' Passes A8R8G8B8 bytes through unchanged in every direction. Each method returns the very array
' it received, so changing the result also changes the input.
Namespace Images

    Public Class PF_A8R8G8B8Converter
        Implements IPixelFormatConverter

        Public Function ToDDSImageData(imageData As Byte()) As Byte() Implements IPixelFormatConverter.ToDDSImageData
            Return imageData
        End Function

        Public Function FromDDSImageData(imageData As Byte()) As Byte() Implements IPixelFormatConverter.FromDDSImageData
            Return imageData
        End Function

        Public Function ToBGRAImageData(sizeX As UInteger, sizeY As UInteger, imageData As Byte()) As Byte() Implements IPixelFormatConverter.ToBGRAImageData
            Return imageData
        End Function

    End Class
End Namespace
