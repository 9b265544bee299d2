' Declares the block layout of a pixel format, with its block width, height and byte size. It also
' gives the image data size for a given size, a DDS mip derived from a previous and current mip,
' and a converter for an encoding profile.
Imports UPK.Utils.Images
Imports UPK.Utils.PackageProfiles

Namespace Images.Converters
    Public Interface IPixelFormatInfo

#Region "Properties"
        ReadOnly Property BlockSizeX As Integer
        ReadOnly Property BlockSizeY As Integer
        ReadOnly Property BlockSize As Coords
        ReadOnly Property BlockDataSize As Integer
#End Region

#Region "Methods"
        Function GetImageDataSize(size As Coords) As Integer
        Function GetDDSMip(previousMipMap As IDDSFileMip, mipmap As IDDSFileMip) As IDDSFileMip
        Function CreateConverter(profile As ITextureEncodingProfile) As IPixelFormatConverter
#End Region

    End Interface
End Namespace
