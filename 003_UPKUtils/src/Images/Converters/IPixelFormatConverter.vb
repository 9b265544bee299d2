' Declares image conversion for one pixel format: data sizes from raw bytes, conversion to BGRA
' and to and from DDS data, and building a child mip from its parent's DDS data under an optional
' size cap. GetIsLastStorageMip tests a width and height for the last stored mip.
Imports UPK.Utils.Images

Namespace Images.Converters
    Public Interface IPixelFormatConverter

#Region "Methods"
        Function GetDataSizeXY(sizeX As UInteger, sizeY As UInteger, imageData As Byte()) As Coords
        Function ToBGRAImageData(coords As Coords, lastMipSize As Coords, submipIndex As Integer, imageData As Byte()) As Byte()
        Function ToDDSImageData(sizeX As UInteger, sizeY As UInteger, imageData As Byte()) As Byte()
        Function FromDDSImageData(size As Coords, imageData As Byte()) As Byte()
        Function ChildMipFromDDSImageData(size As Coords, parentSize As Coords, submipIndex As Integer,
                                          imageData As Byte(), parentImageData As Byte(), maxDataSize As Integer?) As Byte()
        Function GetIsLastStorageMip(sizeX As UInteger, sizeY As UInteger) As Boolean

#End Region

    End Interface
End Namespace
