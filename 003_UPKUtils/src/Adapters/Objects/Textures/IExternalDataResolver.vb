' Locates texture data stored outside the object: it resolves a texture file cache by offset,
' reads and writes local separate data by index, writes PSF data, and reads or clears external
' bulk data through an external storage resolver.
Imports UPK.Utils.ExternalStorages
Imports UPK.Utils.ExternalStorages.TextureFileCaches
Imports UPK.Utils.Core

Namespace Adapters.Objects.Textures
    Public Interface IExternalDataResolver
        ReadOnly Property TextureFileCacheName As String
        Function GetTFC(resolver As IExternalStorageResolver, offset As Long, throwError As Boolean) As ITFC
        Function GetTFCName(resolver As IExternalStorageResolver, offset As Long) As String
        Function GetLocalSeparateData(index As Integer) As Byte()
        Sub WriteLocalSeparateData(diskData As Byte(), index As Integer)

        ''' <summary>
        ''' WritePSFData takes uncompressed bytes, whereas WriteLocalSeparateData takes disk bytes;
        ''' both are addressed by an index.
        ''' </summary>
        Sub WritePSFData(uncompressedData As Byte(), index As Integer)
        Function GetExternalData(data As IBulkDataStorage, externalStorageResolver As IExternalStorageResolver, index As Integer, throwErrors As Boolean) As Byte()
        Sub ClearExternalData(data As IBulkDataStorage,
                              externalStorageResolver As IExternalStorageResolver,
                              throwErrors As Boolean)
    End Interface
End Namespace
