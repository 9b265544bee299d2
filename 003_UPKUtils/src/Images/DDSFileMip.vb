' Holds one mip level's dimensions and raw bytes. ReadMip asks the pixel-format info how many
' bytes a level of the given size takes, reads that many, and wraps them. The caller chooses the
' sizes and must leave the reader at the start of that level.
Imports System.IO
Imports UPK.Utils.Adapters.Objects.Textures
Imports UPK.Utils.Images.Converters

Namespace Images
    Public Class DDSFileMip
        Implements IDDSFileMip

        Private _SizeX As UInteger
        Private _SizeY As UInteger
        Private _RawImageData As Byte()
        ''' <summary>
        ''' Kept separately from the array length and set to the requested byte count.
        ''' </summary>
        Private _RawImageDataSize As Integer
        Public Sub New(sizeX As UInteger, sizeY As UInteger, rawImageData As Byte(), RawImageDataSize As Integer)
            Me._SizeX = sizeX
            Me._SizeY = sizeY
            Me._RawImageData = rawImageData
            Me._RawImageDataSize = RawImageDataSize
        End Sub

        Public ReadOnly Property SizeX As UInteger Implements IMipmap.SizeX
            Get
                Return _SizeX
            End Get
        End Property

        Public ReadOnly Property SizeY As UInteger Implements IMipmap.SizeY
            Get
                Return _SizeY
            End Get
        End Property

        Public ReadOnly Property RawImageData As Byte() Implements IDDSFileMip.RawImageData
            Get
                Return _RawImageData
            End Get
        End Property

        Public ReadOnly Property RawImageDataSize As Integer Implements IDDSFileMip.RawImageDataSize
            Get
                Return _RawImageDataSize
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return $"{SizeX}x{SizeY} Raw data size {RawImageDataSize}"
        End Function


        ''' <summary>
        ''' BinaryReader.ReadBytes returns fewer bytes at end of stream, so on a short file
        ''' RawImageDataSize can exceed RawImageData.Length.
        ''' </summary>
        Public Shared Function ReadMip(reader As BinaryReader, sizeX As UInt32, sizeY As UInt32, pixelFormat As UPK.Utils.Adapters.Objects.Textures.UPixelFormat) As DDSFileMip
            Dim textureData As Byte() = Nothing

            Dim formatInfo As IPixelFormatInfo = PixelFormatInfo.Create(pixelFormat)
            Dim imageDataSize As Integer = formatInfo.GetImageDataSize(New Coords(sizeX, sizeY))
            textureData = reader.ReadBytes(imageDataSize)

            Return New DDSFileMip(sizeX, sizeY, textureData, imageDataSize)
        End Function
    End Class
End Namespace
