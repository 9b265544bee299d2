' Full package interface built on the header adapter: storage, compression state, offset data, and
' import, export and object lists whose entries can be created, added and removed. It also
' provides readers and writers positioned at a Long offset, plus typed queries for textures,
' materials, and static and skeletal meshes. Creation and insertion are declared as separate
' members (CreateObjectExportEntry and AddObjectExportEntry, CreateObjectAdapter and AddObject),
' so a caller that adds an entry uses both. ClearCache and the Updater property complete the
' interface.
Imports UPK.Utils.Adapters.Objects
Imports UPK.Utils.Adapters.Objects.Materials
Imports UPK.Utils.Adapters.Objects.Meshes
Imports UPK.Utils.Adapters.Objects.Textures
Imports UPK.Utils.Adapters.Updaters
Imports UPK.Utils.BinaryExports
Imports UPK.Utils.Compressions
Imports UPK.Utils.Core
Imports UPK.Utils.Data
Imports UPK.Utils.Data.Packages
Imports UPK.Utils.Data.PSF
Imports UPK.Utils.GameProfiles
Imports UPK.Utils.GameProfiles.IdRemappings
Imports UPK.Utils.IO
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.Packages
Imports UPK.Utils.Packages.Info
Imports UPK.Utils.PackageProfiles

Namespace Adapters
    Public Interface IPackageAdapter : Inherits IPackageHeaderAdapter
        ReadOnly Property PackageStorage As IPackageStorage
        ReadOnly Property PSFStorage As IPSFStorage
        ReadOnly Property PackageData As IEnumerable(Of IPackageDataInfo)
        ReadOnly Property ProxyTextures As IEnumerable(Of ITexture2DAdapter)
        ReadOnly Property HasTextures As Boolean
        ReadOnly Property IsFullyCompressed As Boolean
        ReadOnly Property IsCompressed As Boolean
        ReadOnly Property CompressionFlag As CompressionFlag
        ReadOnly Property CanUseTFC As Boolean
        ReadOnly Property ObjectsDataRange As IDataRange
        ReadOnly Property ParentPackageNames As IEnumerable(Of String)
        ReadOnly Property TFCNames As IEnumerable(Of String)
        ReadOnly Property IdRemappings As IPackageRemapping
        ReadOnly Property UncompressedSize As Long
        ''' <summary>
        ''' Both offsets are nullable, so callers must handle Nothing for the shader cache offset
        ''' and for the first serialized object offset.
        ''' </summary>
        ReadOnly Property ShaderCacheLastOffset As Long?
        ReadOnly Property FirstObjectSerializedOffset As Long?
        ReadOnly Property GameProfile As IGame
        Function CreateObjectImportEntry(value As FObjectImport) As IObjectImportAdapter
        Sub AddObjectImportEntry(entry As IObjectImportAdapter)
        ''' <summary>
        ''' Imports are removed by index, whereas exports are removed by passing the entry adapter
        ''' itself.
        ''' </summary>
        Sub RemoveObjectImportEntry(index As Integer)
        Function CreateObjectExportEntry(value As FObjectExport) As IObjectExportAdapter
        Sub AddObjectExportEntry(entry As IObjectExportAdapter)
        Sub RemoveObjectExportEntry(entry As IObjectExportAdapter)
        Function CreateObjectAdapter(value As IObjectExportAdapter) As IObjectAdapter
        Sub AddObject(value As IObjectAdapter)
        Sub RemoveObject(value As IObjectAdapter)
        ''' <summary>
        ''' Offsets are Long, so positions beyond the Int32 range can be represented.
        ''' </summary>
        Function CreateReader(offset As Long) As IUBinaryReader
        Function CreateWriter(offset As Long) As IUBinaryWriter
        ''' <summary>
        ''' Returns the bytes described by a bulk data storage record.
        ''' </summary>
        Function GetData(data As IBulkDataStorage) As Byte()
        ''' <summary>
        ''' The parameter asks for a lower-cased texture object name; the lower-case properties on
        ''' identifiers and headers supply values in that form.
        ''' </summary>
        Function GetSourceTextures(textureObjectNameLowerCase As String) As IEnumerable(Of ITexture2DAdapter)
        Function GetTextureIds() As IEnumerable(Of IGlobalObjectIdentifier)
        ''' <summary>
        ''' GetTextures has one overload filtered by a set of id strings and one without a filter.
        ''' </summary>
        Function GetTextures(ids As IEnumerable(Of String)) As IEnumerable(Of ITexture2DAdapter)
        Function GetTextures() As IEnumerable(Of ITexture2DAdapter)
        Function GetMaterials() As IEnumerable(Of IMaterialAdapter)
        Function GetMaterialInstanceConstants() As IEnumerable(Of IMaterialInstanceConstantAdapter)
        ''' <summary>
        ''' Meshes can be listed either as their export entries or as mesh adapters, for both static
        ''' and skeletal meshes.
        ''' </summary>
        Function GetStaticMeshObjectExports() As IEnumerable(Of IObjectExportAdapter)
        Function GetStaticMeshes() As IEnumerable(Of IStaticMeshAdapter)
        Function GetSkeletalMeshObjectExports() As IEnumerable(Of IObjectExportAdapter)
        Function GetSkeletalMeshes() As IEnumerable(Of ISkeletalMeshAdapter)
        ''' <summary>
        ''' An object can be fetched by its export adapter or by an integer index; GetTexture offers
        ''' the same index lookup, typed as a texture adapter.
        ''' </summary>
        Function GetObject(objectExport As IObjectExportAdapter) As IObjectAdapter
        Function GetObject(objectIndex As Integer) As IObjectAdapter
        Function GetTexture(objectIndex As Integer) As ITexture2DAdapter
        Function GetObjects() As IEnumerable(Of IObjectAdapter)
        Function GetStorageName(uncompressedOffset As Long) As String
        Function GetObjectReferenceEntryExport(ref As Integer) As ObjectReferenceEntryExport
        ''' <summary>
        ''' Bulk data storage is looked up by a 64-bit id together with an index.
        ''' </summary>
        Function GetBulkDataStorage(id As ULong, index As Integer) As IBulkDataStorage
        Sub ClearCache()
        ReadOnly Property Updater As IPackageUpdater
    End Interface
End Namespace
