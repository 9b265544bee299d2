' Declares the texture repository's data model. A definition exposes an id, a reference instance,
' its instances and its proxies. An instance ties a texture adapter to its package and to loaded
' ITextureData. Each comes as a read-only interface plus a writable one, which adds id remapping
' by numeric suffix, adding instances and proxies, matching a source by object id and bulk-data
' offset, and duplicate-id checking.
Imports UPK.Utils.Adapters
Imports UPK.Utils.Adapters.Objects.Textures
Imports UPK.Utils.ExternalStorages

Namespace Repositories
    Public Interface IReadOnlyTextureDefinition

        ReadOnly Property Id As String
        ReadOnly Property Reference As IReadOnlyTextureInstance
        Function GetStorageName() As String
        ReadOnly Property Instances As IEnumerable(Of IReadOnlyTextureInstance)
        ReadOnly Property Proxies As IEnumerable(Of IReadOnlyTextureInstance)

    End Interface


    Public Interface IReadOnlyTextureInstance

        ReadOnly Property Id As String
        ReadOnly Property Data As ITextureData
        ReadOnly Property Package As IPackageAdapter
        ReadOnly Property Texture As ITexture2DAdapter
        ''' <summary>
        ''' Takes a DuplicateIdCheck result, whereas the definition-level LoadData takes only a
        ''' Boolean flag.
        ''' </summary>
        Sub LoadData(ByVal resolver As IExternalStorageResolver, ByVal duplicateIdCheck As DuplicateIdCheck)

    End Interface


    Public Interface ITextureData

        ReadOnly Property FirstUsedMipmap As IMipmapAdapter
        ReadOnly Property IsSupported As Boolean
        ReadOnly Property HasWarning As Boolean
        ReadOnly Property HasError As Boolean
        ReadOnly Property TFC As String
        ReadOnly Property TextureType As TextureType
        ReadOnly Property IsMainGame As Boolean
        ReadOnly Property IsMissingTFC As Boolean

    End Interface


    Public Interface ITextureDefinition
        Inherits IReadOnlyTextureDefinition

        ReadOnly Property ProxyBulkDataOffset As Long
        Sub LoadData(ByVal resolver As IExternalStorageResolver, ByVal flagDuplicateIds As Boolean)
        Sub RemapId(ByVal suffix As Integer)
        Function IsSourceTextureMatch(ByVal proxyTextureId As IObjectIdentifier, ByVal bulkDataOffset As Long) As Boolean
        ''' <summary>
        ''' Returns a DuplicateIdCheck result for the instance under the chosen mode;
        ''' SetDuplicateCheck and the instance's DuplicateIdCheck property hold such values.
        ''' </summary>
        Function CheckDuplicateId(ByVal instance As ITextureInstance, ByVal resolver As IExternalStorageResolver, ByVal duplicateIdCheckMode As DuplicateIdCheckMode) As DuplicateIdCheck
        Sub AddInstance(ByVal instance As ITextureInstance)
        Sub AddProxy(ByVal proxy As ITextureDefinition)
        Sub SetDuplicateCheck(ByVal value As DuplicateIdCheck)

    End Interface


    Public Interface ITextureInstance
        Inherits IReadOnlyTextureInstance

        ReadOnly Property AspectRatio As Double
        ''' <summary>
        ''' Writable on instances, so a definition-level check can record its result per instance.
        ''' </summary>
        Property DuplicateIdCheck As DuplicateIdCheck
        Property IsMultiInstance As Boolean
        Sub RemapId(ByVal suffix As Integer)
        Function IsSourceTextureMatch(ByVal proxyTextureId As IObjectIdentifier, ByVal bulkDataOffset As Long) As Boolean
        Function GetStorageType() As StorageType
        Function GetActualSizeX() As UInteger
        Function GetFirstMip() As IMipmapAdapter
        Function GetMips() As IEnumerable(Of IMipmapAdapter)
        Sub ClearMipData()

    End Interface
End Namespace
