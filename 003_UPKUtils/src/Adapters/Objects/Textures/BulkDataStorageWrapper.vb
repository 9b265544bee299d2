Imports UPK.Utils.Core
Imports UPK.Utils.Compressions
Imports UPK.Utils.Images
Imports UPK.Utils.Images.Converters

Namespace Adapters.Objects.Textures
    ''' <summary>
    ''' Describes where an uncompressed image lies on disk. Instances come only from
    ''' CreateUncompressed here.
    ''' </summary>
    Public Class BulkDataStorageWrapper
        Implements IBulkDataStorage

        ''' <summary>
        ''' Builds a read-only descriptor for pixel data stored without compression; the caller
        ''' gives the position, and the size comes from the pixel format and dimensions.
        ''' </summary>
        Public Shared Function CreateUncompressed(offset As Long, sizeX As UInteger, sizeY As UInteger, pixelFormat As UPixelFormat) As IBulkDataStorage
            ' The image byte count is derived from the pixel format and the width and height.
            Dim imageSize As Integer = PixelFormatInfo.Create(pixelFormat).GetImageDataSize(New Coords(sizeX, sizeY))
            ' The stored offset is shifted four bytes past the given one, so an offset of 100
            ' yields Offset 104, and disk and uncompressed sizes get the same byte count because
            ' nothing is compressed.
            Dim wrapper As New BulkDataStorageWrapper() With {
                ._Offset = offset + 4,
                ._DiskSize = imageSize,
                ._UncompressedSize = imageSize,
                ._CompressionFlag = CompressionFlag.None
            }
            Return wrapper
        End Function

        Private _Offset As Long
        ''' <summary>
        ''' Held as a Long but filled only from the Integer image size, so it never exceeds the
        ''' Integer range for instances built here.
        ''' </summary>
        Private _DiskSize As Long
        Private _UncompressedSize As Integer
        Private _CompressionFlag As CompressionFlag

        Public ReadOnly Property Offset As Long Implements IBulkDataStorage.Offset
            Get
                Return _Offset
            End Get
        End Property

        Public ReadOnly Property DiskSize As Long Implements IBulkDataStorage.DiskSize
            Get
                Return _DiskSize
            End Get
        End Property

        Public ReadOnly Property UncompressedSize As Integer Implements IBulkDataStorage.UncompressedSize
            Get
                Return _UncompressedSize
            End Get
        End Property

        ''' <summary>
        ''' Always None for instances from CreateUncompressed, since no other code sets the field.
        ''' </summary>
        Public ReadOnly Property CompressionFlag As CompressionFlag Implements IBulkDataStorage.CompressionFlag
            Get
                Return _CompressionFlag
            End Get
        End Property
    End Class
End Namespace
