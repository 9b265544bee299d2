Imports UPK.Utils.Adapters.Objects.Textures
Imports UPK.Utils.Images

Namespace Images
    Public Class DXT

        ''' <summary>
        ''' Converts the raw data into DDS layout with the converter for this format and profile,
        ''' then writes a single image with a mip count of 1.
        ''' </summary>
        Public Shared Function CreateDDS(sizeX As UInteger, sizeY As UInteger, pixelFormat As UPixelFormat, profile As PackageProfiles.ITextureEncodingProfile, rawImageData As Byte()) As Byte()
            Dim ddsImgData As Byte() = Images.Converters.PixelFormatInfo.Create(pixelFormat).CreateConverter(profile).ToDDSImageData(sizeX, sizeY, rawImageData)
            Return DXT.CreateDDS(sizeX, sizeY, pixelFormat, {ddsImgData})

        End Function

        ''' <summary>
        ''' imageData is counted and then enumerated, so pass a materialized collection. MipMapCount
        ''' is the image count, the main image included: 10 images give 10.
        ''' </summary>
        Public Shared Function CreateDDS(sizeX As UInteger, sizeY As UInteger, pixelFormat As UPixelFormat, imageData As IEnumerable(Of Byte())) As Byte()
            Dim header As New DDSHeader
            header.Flags = UConstants.DXT.DDSD.CAPS Or UConstants.DXT.DDSD.HEIGHT Or UConstants.DXT.DDSD.WIDTH Or UConstants.DXT.DDSD.PIXELFORMAT
            header.Width = sizeX
            header.Height = sizeY
            header.MipMapCount = CUInt(imageData.Count)
            header.PixelFormat = DDSPixelFormat.FromUPixelFormat(pixelFormat)
            header.Caps = UConstants.DXT.DDSCAPS.TEXTURE
            header.DXT10Header = DDSDXT10Header.FromUPixelFormat(pixelFormat)
            Return CreateDDS(header, imageData)
        End Function

        ''' <summary>
        ''' Output is the magic value, then the header bytes, then each image's bytes in sequence
        ''' order with no padding.
        ''' </summary>
        Public Shared Function CreateDDS(header As DDSHeader, imageData As IEnumerable(Of Byte())) As Byte()
            Dim res As Byte() = BitConverter.GetBytes(UConstants.DXT.DDSHeader)
            res = res.Concat(header.GetBytes()).ToArray()
            For Each img In imageData
                res = res.Concat(img).ToArray()
            Next

            Return res
        End Function


    End Class
End Namespace
