' Converts raw texture bytes of one pixel format into BGRA pixels of a given size, and to and from
' the layout used for DDS data.
Namespace Images
    Public Interface IPixelFormatConverter

        Function ToBGRAImageData(sizeX As UInteger, sizeY As UInteger, imageData As Byte()) As Byte()

        Function ToDDSImageData(imageData As Byte()) As Byte()

        Function FromDDSImageData(imageData As Byte()) As Byte()

    End Interface
End Namespace
