' Texture interfaces: a texture object also acts as its own external data resolver and exposes its
' size, original size, pixel format, mip count, role and storage type. Mipmaps are fetched with a
' MipLoadMode that picks which mips to load and an AccessMode that picks how their data is
' accessed. The enums below classify mip loading, storage location, texture role and pixel format.
Imports UPK.Utils.Adapters.Updaters.Results
Imports UPK.Utils.Core
Imports UPK.Utils.ExternalStorages
Imports UPK.Utils.GameProfiles
Imports UPK.Utils.Images
Imports UPK.Utils.PackageProfiles
Imports UPK.Utils.TexturePacks
Imports UPK.Utils.TexturePacks.TFCs

Namespace Adapters.Objects.Textures
    Public Interface ITexture2DAdapter : Inherits IObjectAdapter, IExternalDataResolver
        ReadOnly Property ObjectName As String
        ReadOnly Property SizeX As Integer
        ReadOnly Property SizeY As Integer
        ReadOnly Property OriginalSizeX As Integer
        ReadOnly Property OriginalSizeY As Integer
        ReadOnly Property PixelFormat As UPixelFormat
        ReadOnly Property PixelFormatName As String
        ReadOnly Property MipmapCount As Integer
        ReadOnly Property TextureType As TextureType
        ReadOnly Property StorageType As StorageType
        ReadOnly Property SourceFilePath As String
        ReadOnly Property SourceFileTimestamp As String
        ReadOnly Property Header As Texture2DHeader
        ReadOnly Property ExtraData As Texture2DExtraData
        ReadOnly Property EncodingProfile As ITextureEncodingProfile
        ReadOnly Property PSFFileInfo As System.IO.FileInfo
        ''' <summary>
        ''' GetDDSTextureData and GetExternalPackageTextureData both return ITextureUpdateData, the
        ''' type Update accepts, so either source can feed an update.
        ''' </summary>
        Function Update(textureEntry As ITextureUpdateData) As ObjectUpdateResult
        Function GetDDSTextureData(ddsFileInfo As System.IO.FileInfo) As ITextureUpdateData
        Function GetExternalPackageTextureData(externalTextureUpdateResult As ITextureUpdateResult) As ITextureUpdateData
        ''' <summary>
        ''' Building an export entry needs the DDS file, an output directory, the package folder, a
        ''' version number, a TFC switch and two TFC factories, one local and one external.
        ''' </summary>
        Function GetExportTextureEntry(ddsFileInfo As System.IO.FileInfo,
                                       outputDir As System.IO.DirectoryInfo,
                                       packageFolder As IPackageFolder,
                                       version As Integer,
                                       enableTFCs As Boolean,
                                       localTFCFactory As ITFCFactory,
                                       externalTFCFactory As ITFCFactory) As FTextureEntry
        Function GetTextureInfo() As ITextureInfo
        ''' <summary>
        ''' The result is nullable, so callers handle Nothing.
        ''' </summary>
        Function GetPackageExternalStorageOffset() As Long?
        Function GetHasMipmap(bulkDataOffset As Long) As Boolean
        Function GetMipmaps(loadMode As MipLoadMode, dataLoadMode As AccessMode, Optional throwMipErrors As Boolean = False) As IEnumerable(Of IMipmapAdapter)
        Function GetFirstResolvedMip(externalStorageResolver As IExternalStorageResolver) As IMipmapAdapter
        Sub ClearImageData(resolver As ExternalStorages.IExternalStorageResolver, throwErrors As Boolean)
    End Interface

    ''' <summary>
    ''' Values are implicit: None is 0, FirstUsed is 1, AllUsed is 2 and All is 3.
    ''' </summary>
    Public Enum MipLoadMode
        None
        FirstUsed
        AllUsed
        All
    End Enum

    ''' <summary>
    ''' The ten members are numbered implicitly in declaration order, from Undetermined at 0 to
    ''' LocalSeparateData at 9, so inserting a member renumbers every member after it.
    ''' </summary>
    Public Enum StorageType
        Undetermined
        Local
        TFC
        NoMipmaps
        EmptyMipmaps
        ExternalPackage
        PSF
        MipmapErrors
        LocalCompressedData
        LocalSeparateData
    End Enum

    ''' <summary>
    ''' The eleven members are numbered implicitly, from Texture at 0 to DuplicateIdChecksum at 10.
    ''' </summary>
    Public Enum TextureType
        Texture
        UI
        Normal
        Specular
        Emissive
        Occlusion
        Mask
        Cubemap
        Other
        DuplicateId
        DuplicateIdChecksum
    End Enum

    ''' <summary>
    ''' The explicit values skip 3, so casting a raw 3 yields no named member; Undefined is -1 and
    ''' NotSupported is 11.
    ''' </summary>
    Public Enum UPixelFormat
        Undefined = -1
        PF_DXT1 = 0
        PF_DXT3 = 1
        PF_DXT5 = 2
        PF_BC4 = 4
        PF_BC5 = 5
        PF_BC7 = 6
        PF_G8 = 7
        PF_A8R8G8B8 = 8
        PF_B8G8R8A8 = 9
        PF_V8U8 = 10
        NotSupported = 11
    End Enum
End Namespace
