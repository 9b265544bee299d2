' Lists the collection storage kinds treated as supported; NoMipmaps, EmptyMipmaps and
' MipmapErrors are not among them.
Namespace Adapters.Objects.Textures
    Public Class StorageTypes
        Public Shared SupportedStorageType As IEnumerable(Of StorageType) =
        {
                StorageType.Local,
                StorageType.TFC,
                StorageType.LocalCompressedData,
                StorageType.LocalSeparateData,
                StorageType.PSF
        }

    End Class
End Namespace
