' One texture mipmap: its last sizes, sub-mip index, on-disk bulk data range and bulk data record,
' plus reading it with a load mode and shifting its local offsets. Its image data can be fetched,
' checksummed or cleared through an external storage resolver, and IMipmapImageData carries the
' bytes together with any loading error.
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.Core
Imports UPK.Utils.ExternalStorages
Imports UPK.Utils.ExternalStorages.TextureFileCaches

Namespace Adapters.Objects.Textures
    Public Interface IMipmapAdapter : Inherits IMipmapStorage, IFileData
        ReadOnly Property LastMipSizeX As UInteger
        ReadOnly Property LastMipSizeY As UInteger
        ReadOnly Property SubMipIndex As Integer
        ReadOnly Property IsSupportedSize As Boolean
        ReadOnly Property BulkDataOnDisk As UDataBlockRange
        ReadOnly Property ByteBulkData As FByteBulkData
        ''' <summary>
        ''' Overloads adds a Read variant with a load mode and an importing flag next to the one
        ''' inherited from IFileData.
        ''' </summary>
        Overloads Sub Read(reader As IUBinaryReader, loadMode As FByteBulkDataLoadMode, isImporting As Boolean)
        Sub UpdateLocalOffsets(increment As Long, minOffset As Long?)
        Sub Print(Optional prefix As String = "")
        Sub WriteImageDiskData(diskData As Byte())
        Function GetImageDataChecksum(resolver As IExternalStorageResolver, clearImageData As Boolean, Optional maxDataSize As Integer? = Nothing) As String
        Function GetImageData(resolver As ExternalStorages.IExternalStorageResolver, throwErrors As Boolean) As IMipmapImageData
        Sub ClearImageData(resolver As ExternalStorages.IExternalStorageResolver, throwErrors As Boolean)
    End Interface

    ''' <summary>
    ''' Bytes and an error description travel together, so callers can test HasLoadingError rather
    ''' than infer failure from Data.
    ''' </summary>
    Public Interface IMipmapImageData
        ReadOnly Property Data As Byte()
        ReadOnly Property LoadingErrorMessage As String
        ReadOnly Property HasLoadingError As Boolean
    End Interface
End Namespace
