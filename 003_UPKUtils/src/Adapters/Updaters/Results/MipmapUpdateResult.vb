' Holds a fixed snapshot of one mipmap after a texture update: its dimensions, the range of its
' bulk data on disk, its uncompressed size and its compression flag. The values are read from the
' mip adapter once in the constructor, and the properties only return those fields.
Imports UPK.Utils.Adapters.Objects.Textures
Imports UPK.Utils.Compressions
Imports UPK.Utils.Core

Namespace Adapters.Updaters.Results

  Public Class MipmapUpdateResult
    Implements IMipmapUpdateResult

    Private ReadOnly _sizeX As UInteger
    Private ReadOnly _sizeY As UInteger
    Private ReadOnly _bulkDataOnDisk As UDataBlockRange
    Private ReadOnly _uncompressedSize As Integer
    Private ReadOnly _compression As CompressionFlag

    ''' <summary>
    ''' All five values are taken from mip here and never refreshed, so later changes to the
    ''' adapter's own sizes or flag do not show up in this result.
    ''' </summary>
    Public Sub New(mip As IMipmapAdapter)
      _sizeX = mip.SizeX
      _sizeY = mip.SizeY
      _bulkDataOnDisk = mip.BulkDataOnDisk
      _compression = mip.CompressionFlag
      _uncompressedSize = mip.UncompressedSize
    End Sub

    Public ReadOnly Property SizeX As UInteger Implements IMipmapUpdateResult.SizeX
      Get
        Return _sizeX
      End Get
    End Property

    Public ReadOnly Property SizeY As UInteger Implements IMipmapUpdateResult.SizeY
      Get
        Return _sizeY
      End Get
    End Property

    Public ReadOnly Property BulkDataOnDisk As UDataBlockRange Implements IMipmapUpdateResult.BulkDataOnDisk
      Get
        Return _bulkDataOnDisk
      End Get
    End Property

    Public ReadOnly Property UncompressedSize As Integer Implements IMipmapUpdateResult.UncompressedSize
      Get
        Return _uncompressedSize
      End Get
    End Property

    Public ReadOnly Property Compression As CompressionFlag Implements IMipmapUpdateResult.Compression
      Get
        Return _compression
      End Get
    End Property

    ''' <summary>
    ''' The text shows only the dimensions and the bulk data range, for example "MipmapUpdateResult:
    ''' 256x128, BulkDataOnDisk: " followed by the range's own text.
    ''' </summary>
    Public Overrides Function ToString() As String
      Return $"MipmapUpdateResult: {_sizeX}x{_sizeY}, BulkDataOnDisk: {_bulkDataOnDisk}"
    End Function


  End Class
End Namespace
