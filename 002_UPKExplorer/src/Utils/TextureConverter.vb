' Turns raw texture bytes into a DDS payload, a frozen WPF BitmapImage, or an image file. The
' public GetBitmap picks a converter for the pixel format and encoding profile and decodes the
' data to 32-bit BGRA. The private GetBitmap then wraps that buffer in a GDI+ Bitmap without
' copying it, encodes it to a memory stream and loads the stream into a BitmapImage. SaveBitmap
' uses the same pinned-buffer wrapping to write the data to disk.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Windows.Media.Imaging
Imports UPK.Utils
Imports UPK.Utils.Adapters.Objects.Textures
Imports UPK.Utils.Images
Imports UPK.Utils.Images.Converters
Imports UPK.Utils.PackageProfiles

Namespace Utils
    Public Class TextureConverter

        Public Shared Function GetDDS(sizeX As UInteger, sizeY As UInteger, pixelFormat As UPixelFormat, profile As ITextureEncodingProfile, imageData As Byte()) As Byte()
            Return DXT.CreateDDS(sizeX, sizeY, pixelFormat, profile, imageData)
        End Function

        Public Shared Function GetBitmap(sizeX As UInteger, sizeY As UInteger, lastMipSizeX As UInteger, lastMipSizeY As UInteger, subMipIndex As Integer, pixelFormat As UPixelFormat, profile As ITextureEncodingProfile, imageData As Byte(),
                                         decodeFullData As Boolean, isAlphaEnabled As Boolean) As BitmapImage

            Dim pixFormatConverter As IPixelFormatConverter = PixelFormatInfo.Create(pixelFormat).CreateConverter(profile)
            Dim bytesSizeCoords As Coords = Nothing
            Dim textureSizeCoords As Coords = Nothing
            ' With full decoding, the converter derives the dimensions from the data, and those
            ' dimensions serve both as buffer size and texture size. Otherwise the buffer is
            ' sizeX×sizeY and the last mip size is passed as the texture size.
            If decodeFullData Then
                bytesSizeCoords = pixFormatConverter.GetDataSizeXY(sizeX, sizeY, imageData)
                textureSizeCoords = bytesSizeCoords
            Else
                bytesSizeCoords = New Coords(sizeX, sizeY)
                textureSizeCoords = New Coords(lastMipSizeX, lastMipSizeY)
            End If
            Dim bgraData As Byte() = pixFormatConverter.ToBGRAImageData(bytesSizeCoords, textureSizeCoords, subMipIndex, imageData)
            ' The bitmap dimensions come from bytesSizeCoords, so bgraData must hold X×Y×4 bytes
            ' for those coordinates.
            Return GetBitmap(bytesSizeCoords, System.Drawing.Imaging.PixelFormat.Format32bppArgb, bgraData, isAlphaEnabled)
        End Function

        Private Shared Function GetBitmap(size As Coords, pixelFormat As PixelFormat, imageData As Byte(), isAlphaEnabled As Boolean) As BitmapImage
            Dim result As BitmapImage = Nothing
            ' The array is pinned so the garbage collector cannot move it while the Bitmap reads
            ' from its raw address. It must be released in Finally whether or not encoding
            ' succeeds.
            Dim pinnedArray As GCHandle = GCHandle.Alloc(imageData, GCHandleType.Pinned)
            Try
                Dim pinnedBGRADataPtr As IntPtr = Marshal.UnsafeAddrOfPinnedArrayElement(imageData, 0)
                Using ms As New MemoryStream()
                    ' The stride of size.X*4 assumes tightly packed rows of four bytes per pixel
                    ' with no padding.
                    Using tempBmp As New Bitmap(size.X, size.Y, size.X * 4, System.Drawing.Imaging.PixelFormat.Format32bppArgb, pinnedBGRADataPtr)
                        Dim saveFormat As ImageFormat = ImageFormat.Bmp
                        ' PNG is chosen when alpha is enabled; otherwise the image is encoded as
                        ' BMP.
                        If isAlphaEnabled Then saveFormat = ImageFormat.Png
                        tempBmp.Save(ms, saveFormat)
                        ' Rewinding is required, or the decoder would start reading at the end of
                        ' the stream.
                        ms.Position = 0

                        result = New BitmapImage()
                        result.BeginInit()
                        result.StreamSource = ms
                        ' OnLoad makes EndInit read the whole stream at once, which lets the Using
                        ' block dispose the stream right after. Freeze makes the image immutable
                        ' so it can be passed across threads.
                        result.CacheOption = BitmapCacheOption.OnLoad
                        result.EndInit()
                        result.Freeze()
                    End Using
                End Using
            Finally
                pinnedArray.Free()
            End Try
            Return result
        End Function

        ''' <summary>
        ''' The data must be BGRA, with at least size.X×size.Y×4 bytes.
        ''' </summary>
        Public Shared Sub SaveBitmap(fileInfo As FileInfo, size As Coords, imageData As Byte())
            Dim pinnedArray As GCHandle = GCHandle.Alloc(imageData, GCHandleType.Pinned)
            Try
                Dim pinnedBGRADataPtr As IntPtr = Marshal.UnsafeAddrOfPinnedArrayElement(imageData, 0)
                Using tempBmp As New Bitmap(size.X, size.Y, size.X * 4, PixelFormat.Format32bppArgb, pinnedBGRADataPtr)
                    tempBmp.Save(fileInfo.FullName)
                End Using
            Finally
                pinnedArray.Free()
            End Try
        End Sub
    End Class
End Namespace
