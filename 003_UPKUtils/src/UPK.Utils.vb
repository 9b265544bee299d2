' Holds the fixed values that the package-handling code shares. These are the supported pixel
' formats, default object paths, package signatures and version values, file extensions and
' suffixes, flag bit masks, DDS header constants and the class names of supported objects.
' Everything is Shared, so one copy serves the whole application domain and no instance is needed
' to read it. Shared fields are initialized top to bottom, and several arrays here are built from
' members declared above them. Writable properties can be reassigned at run time, but arrays
' filled from them keep the values captured when the type was first initialized.
Imports UPK.Utils.Adapters.Objects.Textures

Public Class UConstants

	''' <summary>
	''' This is a public field rather than a read-only property, so the whole list can be replaced
	''' at run time. Every entry of B8G8R8A8ExportPixelFormats also appears here. The six remaining
	''' entries are the DXT1/3/5 and BC4/5/7 block formats.
	''' </summary>
	Public Shared SupportedPixelFormats As IEnumerable(Of UPixelFormat) = {
		UPixelFormat.PF_DXT1,
		UPixelFormat.PF_DXT3,
		UPixelFormat.PF_DXT5,
		UPixelFormat.PF_A8R8G8B8,
		UPixelFormat.PF_B8G8R8A8,
		UPixelFormat.PF_V8U8,
		UPixelFormat.PF_G8,
		UPixelFormat.PF_BC4,
		UPixelFormat.PF_BC5,
		UPixelFormat.PF_BC7
	}

	''' <summary>
	''' This list is a subset of SupportedPixelFormats: its four entries are the non-block formats
	''' of that list. A format added here but not there would break that subset relation.
	''' </summary>
	Public Shared B8G8R8A8ExportPixelFormats As IEnumerable(Of UPixelFormat) = {
		UPixelFormat.PF_A8R8G8B8,
		UPixelFormat.PF_B8G8R8A8,
		UPixelFormat.PF_V8U8,
		UPixelFormat.PF_G8
	}

    ''' <summary>
    ''' The message is a writable property, so any code that reads it gets whatever value it holds
    ''' at that moment.
    ''' </summary>
    Public Shared Property ExcludedFileMessage As String = "This package file is excluded in the game profile"
    Public Shared Property DefaultTexture2DGroupPath As String = "Default__Texture2D"
    Public Shared Property DefaultMaterialGroupPath As String = "Default__Material"
    Public Shared Property DefaultMaterialInstanceConstantGroupPath As String = "Default__MaterialInstanceConstant"
    Public Shared Property DefaultStaticMeshGroupPath As String = "Default__StaticMesh"
    ''' <summary>
    ''' These three paths are copied into _DefaultSkeletalMeshGroupPaths once, when UConstants is
    ''' first used. Reassigning one of them afterwards leaves that array unchanged.
    ''' </summary>
    Public Shared Property DefaultSkeletalMeshGroupPath As String = "Default__SkeletalMesh"
    Public Shared Property DefaultSkeletalMeshSkeletonGroupPath As String = "Default__SkeletalMeshSkeleton"
    Public Shared Property DefaultThiefSkeletalMeshGroupPath As String = "Default__ThiefSkeletalMesh"

    ''' <summary>
    ''' This must stay below the three properties it reads. Shared initializers run in textual
    ''' order, so declaring it earlier would fill the array with Nothing entries.
    ''' </summary>
    Private Shared _DefaultSkeletalMeshGroupPaths As IEnumerable(Of String) = {
		DefaultSkeletalMeshGroupPath,
		DefaultSkeletalMeshSkeletonGroupPath,
		DefaultThiefSkeletalMeshGroupPath
	}
    ''' <summary>
    ''' The getter returns the same array every time, typed as IEnumerable. Its order matches
    ''' SkeletalMeshClasses: the plain, skeleton and Thief variants.
    ''' </summary>
    Public Shared ReadOnly Property DefaultSkeletalMeshGroupPaths As IEnumerable(Of String)
        Get
            Return _DefaultSkeletalMeshGroupPaths
        End Get
    End Property

    ''' <summary>
    ''' ASCII decoding turns any byte above 127 into '?', so a name read this way loses non-ASCII
    ''' characters.
    ''' </summary>
    Public Shared Property BinaryReaderEncoding As Text.Encoding = Text.Encoding.ASCII
    ''' <summary>
    ''' ASCII encoding writes '?' (one byte, &amp;H3F) for any character above 127. For example, "é"
    ''' is written as that single byte, not as its UTF-8 form.
    ''' </summary>
    Public Shared Property BinaryWriterEncoding As Text.Encoding = Text.Encoding.ASCII

    ''' <summary>
    ''' 131072 = 128 × 1024 = &amp;H20000 bytes. Because this is a Const, its value is compiled into
    ''' calling code, so changing it means rebuilding the callers too.
    ''' </summary>
    Public Const DefaultMaxBlockSize As Integer = 131072
    ''' <summary>
    ''' This is also a Const measured as a plain Integer count of 2048, so the same rebuild rule
    ''' applies.
    ''' </summary>
    Public Const DuplicateIdMaxMD5Size As Integer = 2048

    ''' <summary>
    ''' These are private, so no code outside UConstants can read them. The DXT5 value is twice the
    ''' DXT1 value.
    ''' </summary>
    Private Const DXT1PixelToBiteSizeRatio As Double = 0.25
    Private Const DXT5PixelToBiteSizeRatio As Double = 0.5

    ''' <summary>
    ''' The little- and big-endian signatures are byte reversals of each other: 9E 2A 83 C1 reversed
    ''' is C1 83 2A 9E. The same four bytes read through a little-endian reader therefore match one
    ''' value or the other, depending on the byte order they were written in.
    ''' </summary>
    Public Shared Property LittleEndianPackageSignature As UInt32 = &H9E2A83C1UI
    ''' <summary>
    ''' This is a separate signature value. It is not included in FullyCompressedPackageVersions.
    ''' </summary>
    Public Shared Property VoidEngineSignature As UInt32 = &H4B504B41UI
    ''' <summary>
    ''' FullyCompressedPackageVersions, just below, holds seven values. Its first entry is copied
    ''' from LittleEndianPackageSignature at initialization, so later reassigning that property does
    ''' not update the list. BigEndianPackageSignature is not among the seven.
    ''' </summary>
    Public Shared Property BigEndianPackageSignature As UInt32 = &HC1832A9EUI
    'Add more types of package here
    Public Shared Property FullyCompressedPackageVersions As IEnumerable(Of UInt32) = {
		LittleEndianPackageSignature,
		&H10000UI,
		&H20000UI,
		&H80000UI,
		&H200000UI,
		&HFC00UI,
		&H3C540000UI
	}

    ''' <summary>
    ''' &amp;H8000 is 32768. Unlike the Const sizes above, this is a writable property.
    ''' </summary>
    Public Shared Property MaxSupportedTextureSize As Integer = &H8000

    ''' <summary>
    ''' VB string literals have no escape sequences, so this is a literal backslash followed by an
    ''' asterisk: two characters.
    ''' </summary>
    Public Shared Property ReccursivePathSuffix As String = "\*"
    ''' <summary>
    ''' Each storage label below is a plain writable String. A comparison against one of them uses
    ''' whatever value it holds at the time of the call.
    ''' </summary>
    Public Shared Property LocalStorageName As String = "Local"
    Public Shared Property LocalSeparateDataStorageName As String = "Local (separate)"
    Public Shared Property SubmipStorageName As String = "Sub-mip"
    Public Shared Property LocalStorageAsExternalPackageName As String = "Local used as ext. package"
    Public Shared Property NoMipmapStorageName As String = "No mipmaps"
    Public Shared Property EmptyMipmapStorageName As String = "Empty mipmaps"
    Public Shared Property MipmapErrorStorageName As String = "Mipmap error"
    Public Shared Property LocalCompressedStorageName As String = "Local compressed"
    Public Shared Property MissingExternalPackage As String = "Unresolved external package"
    ''' <summary>
    ''' This extension and the next two start with a dot, like the ones below. They can be appended
    ''' directly to a base file name, so "Texture2D_x" + TFCMappingExtension gives
    ''' "Texture2D_x.TFCMapping".
    ''' </summary>
    Public Shared Property TFCMappingExtension As String = ".TFCMapping"
    Public Shared Property PackagePatchExtension As String = ".PackagePatch"
    Public Shared Property UncompressedSizeExtension As String = ".uncompressed_size"
    Public Shared Property CustomTFCNameStart As String = "Texture2D_"

    ''' <summary>
    ''' Each of these four includes the leading dot. Changing one without the dot would change every
    ''' path built by plain concatenation.
    ''' </summary>
    Public Shared Property TFCExtension As String = ".tfc"
    Public Shared Property PSFExtension As String = ".psf"
    Public Shared Property DDSExtension As String = ".dds"
    Public Shared Property USDXExtension As String = ".usdx"

    ''' <summary>
    ''' Most suffixes here have no leading dot, except IdRemappingsFileSuffix, which carries its own
    ''' ".IdRemappings.xml". Any code that joins them must add separators for the others itself.
    ''' </summary>
    Public Shared Property TFCInstalledExtensionSuffix As String = "Installed"
    Public Shared Property IdRemappingsFileSuffix As String = ".IdRemappings.xml"
    Public Shared Property BackupUPKExtensionSuffix As String = "Backup"
    Public Shared Property BackupEXEExtensionSuffix As String = "TFCInstallerBackup"
    Public Shared Property BackupTOCFileExtensionSuffix As String = "TFCInstallerTOCBackup"
    Public Shared Property BackupSubFolderV1 As String = "Backups"
    ''' <summary>
    ''' The two backup folder names sit side by side, so both can be checked when searching for
    ''' existing backups.
    ''' </summary>
    Public Shared Property BackupSubFolderV2 As String = "TFCInstallerBackups"
    Public Shared Property BackupIdV3FileName As String = "TFCInstallerBackupsV3"
    Public Shared Property ModInfoFileName As String = "ModInfo.xml"

    ''' <summary>
    ''' This extension has a leading dot; the two tags after it are bare names with no dot or
    ''' brackets.
    ''' </summary>
    Public Shared Property BinaryExportExtension As String = ".upkbin"
    Public Shared Property ObjectExportTag As String = "ObjectExportData"
    Public Shared Property ObjectSerializedDataTag As String = "SerializedData"

    ''' <summary>
    ''' Each mask is a single distinct bit, so masks combine with Or and are tested with And. For
    ''' example, flags &amp;H41 And SeparateData gives &amp;H40 (set), StoreInSeparateFile gives
    ''' &amp;H1 (set), and CompressedZlib gives 0 (clear).
    ''' </summary>
    Public Class BulkDataMasks

        Public Shared ReadOnly Property StoreInSeparateFile As UInt32 = &H1UI

        ''' <summary>
        ''' The three compression bits are separate (&amp;H2, &amp;H10, &amp;H80). Nothing in the
        ''' type stops a flags value from holding more than one, so each must be tested on its own.
        ''' </summary>
        Public Shared ReadOnly Property CompressedZlib As UInt32 = &H2UI
        Public Shared ReadOnly Property CompressedLzo As UInt32 = &H10UI
        Public Shared ReadOnly Property CompressedLzx As UInt32 = &H80UI

        Public Shared ReadOnly Property Unused As UInt32 = &H20UI

        ''' <summary>
        ''' &amp;H40 overlaps none of the masks above, so it can appear together with any of them.
        ''' </summary>
        Public Shared ReadOnly Property SeparateData As UInt32 = &H40UI
    End Class
    ''' <summary>
    ''' These are package-level bits, tested the same way: for example, &amp;H2000008 has both
    ''' PKG_Cooked and PKG_StoreCompressed set.
    ''' </summary>
    Public Class PackageFlags
        Public Shared ReadOnly Property PKG_Cooked As UInt32 = &H8UI
        Public Shared ReadOnly Property PKG_StoreCompressed As UInt32 = &H2000000UI
    End Class
    ''' <summary>
    ''' Mesh property names are kept as getter-only strings, so callers share one spelling.
    ''' </summary>
    Public Class MeshProperties
        Public Shared ReadOnly Property LODInfo As String = "LODInfo"
        Public Shared ReadOnly Property bEnableShadowCasting As String = "bEnableShadowCasting"
    End Class

    ''' <summary>
    ''' Each Texture2D property name here is a getter-only auto-property, set once when the class is
    ''' first used.
    ''' </summary>
    Public Class Texture2DProperties
        Public Shared ReadOnly Property SizeX As String = "SizeX"
        Public Shared ReadOnly Property SizeY As String = "SizeY"
        Public Shared ReadOnly Property OriginalSizeX As String = "OriginalSizeX"
        Public Shared ReadOnly Property OriginalSizeY As String = "OriginalSizeY"
        Public Shared ReadOnly Property Format As String = "Format"
        Public Shared ReadOnly Property TextureFileCacheName As String = "TextureFileCacheName"
        Public Shared ReadOnly Property MipTailBaseIdx As String = "MipTailBaseIdx"
        Public Shared ReadOnly Property MipTailInfo As String = "MipTailInfo"
        Public Shared ReadOnly Property FirstResourceMemMip As String = "FirstResourceMemMip"
        Public Shared ReadOnly Property MipGenSettings As String = "MipGenSettings"
        Public Shared ReadOnly Property SourceFilePath As String = "SourceFilePath"
        Public Shared ReadOnly Property SourceFileTimestamp As String = "SourceFileTimestamp"
        Public Shared ReadOnly Property CookedBulkDataOwnerKey As String = "CookedBulkDataOwnerKey"
        Public Shared ReadOnly Property NeverStream As String = "NeverStream"
        Public Shared ReadOnly Property LODGroup As String = "LODGroup"
        Public Shared ReadOnly Property SRGB As String = "SRGB"
		''' <summary>
		''' This nested class holds a setting value rather than a property name. It is reached as
		''' UConstants.Texture2DProperties.MipGenSetting.TMGS_NoMipmaps.
		''' </summary>
		Public Class MipGenSetting
			Public Shared ReadOnly Property TMGS_NoMipmaps As String = "TMGS_NoMipmaps"
		End Class


	End Class

    ''' <summary>
    ''' The DDS file-format constants follow the public DirectDraw Surface layout: the magic number,
    ''' header flags, pixel-format flags, FourCC codes, caps bits and the DX10 extended-header
    ''' enums.
    ''' </summary>
    Public Class DXT

        ''' <summary>
        ''' Compare this against the first four bytes of a file read as a little-endian UInt32; a
        ''' big-endian read would not match.
        ''' </summary>
        Public Shared ReadOnly Property DDSHeader As UInt32 = &H20534444UI  'DDS
        ''' <summary>
        ''' These are header flag bits that are Or'd together. CAPS, HEIGHT, WIDTH and PIXELFORMAT
        ''' give &amp;H1007; adding MIP gives &amp;H21007, and adding LINEARSIZE as well gives
        ''' &amp;HA1007.
        ''' </summary>
        Public Class DDSD
            Public Shared ReadOnly Property CAPS As UInteger = &H1UI
            Public Shared ReadOnly Property HEIGHT As UInteger = &H2UI
            Public Shared ReadOnly Property WIDTH As UInteger = &H4UI
            Public Shared ReadOnly Property PITCH As UInteger = &H8UI
            Public Shared ReadOnly Property PIXELFORMAT As UInteger = &H1000UI
            Public Shared ReadOnly Property MIP As UInteger = &H20000UI
            Public Shared ReadOnly Property LINEARSIZE As UInteger = &H80000UI
            Public Shared ReadOnly Property DEPTH As UInteger = &H800000UI
        End Class
        ''' <summary>
        ''' These are pixel-format flag bits. A block-compressed file sets FOURCC (&amp;H4), while
        ''' an uncompressed one with alpha sets RGB Or ALPHAPIXELS = &amp;H41.
        ''' </summary>
        Public Class DDPF
            'http://msdn.microsoft.com/en-us/library/bb943984.aspx
            Public Shared ReadOnly Property ALPHAPIXELS As UInteger = &H1UI
            Public Shared ReadOnly Property ALPHA As UInteger = &H2UI
            Public Shared ReadOnly Property FOURCC As UInteger = &H4UI
            Public Shared ReadOnly Property RGB As UInteger = &H40UI

            Public Shared ReadOnly Property YUV As UInteger = &H200UI
            Public Shared ReadOnly Property LUMINANCE As UInteger = &H20000UI
        End Class
        ''' <summary>
        ''' A FourCC value is read from the pixel-format block as a little-endian UInt32. When it
        ''' equals DX10, a DX10 extended header follows, and that header carries a DXGI_FORMAT value
        ''' and a resource dimension.
        ''' </summary>
        Public Class DXTFOURCC
            Public Shared ReadOnly Property DXT1 As UInteger = &H31545844UI
            Public Shared ReadOnly Property DXT2 As UInteger = &H32545844UI
            Public Shared ReadOnly Property DXT3 As UInteger = &H33545844UI
            Public Shared ReadOnly Property DXT4 As UInteger = &H34545844UI
            Public Shared ReadOnly Property DXT5 As UInteger = &H35545844UI
            Public Shared ReadOnly Property BC4U As UInteger = &H55344342UI
            Public Shared ReadOnly Property BC5U As UInteger = &H55354342UI
            Public Shared ReadOnly Property ATI2 As UInteger = &H32495441UI
            Public Shared ReadOnly Property DX10 As UInteger = &H30315844UI 'DX10
        End Class
        ''' <summary>
        ''' A mipmapped 2D texture Ors all three caps bits: &amp;H8 Or &amp;H400000 Or &amp;H1000 =
        ''' &amp;H401008.
        ''' </summary>
        Public Class DDSCAPS
            Public Shared ReadOnly Property COMPLEX As UInteger = &H8UI
            Public Shared ReadOnly Property MIPMAP As UInteger = &H400000UI
            Public Shared ReadOnly Property TEXTURE As UInteger = &H1000UI
        End Class

        ''' <summary>
        ''' These follow the DXGI_FORMAT numbering. The values are not contiguous: they jump from
        ''' 115 to 130 and from 132 to 189, so they cannot be used as indices into an array.
        ''' </summary>
        Public Class DXGI_FORMAT
            Public Shared ReadOnly Property DXGI_FORMAT_UNKNOWN As UInt32 = 0
            Public Shared ReadOnly Property DXGI_FORMAT_R32G32B32A32_TYPELESS As UInt32 = 1
            Public Shared ReadOnly Property DXGI_FORMAT_R32G32B32A32_FLOAT As UInt32 = 2
            Public Shared ReadOnly Property DXGI_FORMAT_R32G32B32A32_UINT As UInt32 = 3
            Public Shared ReadOnly Property DXGI_FORMAT_R32G32B32A32_SINT As UInt32 = 4
            Public Shared ReadOnly Property DXGI_FORMAT_R32G32B32_TYPELESS As UInt32 = 5
            Public Shared ReadOnly Property DXGI_FORMAT_R32G32B32_FLOAT As UInt32 = 6
            Public Shared ReadOnly Property DXGI_FORMAT_R32G32B32_UINT As UInt32 = 7
            Public Shared ReadOnly Property DXGI_FORMAT_R32G32B32_SINT As UInt32 = 8
            Public Shared ReadOnly Property DXGI_FORMAT_R16G16B16A16_TYPELESS As UInt32 = 9
            Public Shared ReadOnly Property DXGI_FORMAT_R16G16B16A16_FLOAT As UInt32 = 10
            Public Shared ReadOnly Property DXGI_FORMAT_R16G16B16A16_UNORM As UInt32 = 11
            Public Shared ReadOnly Property DXGI_FORMAT_R16G16B16A16_UINT As UInt32 = 12
            Public Shared ReadOnly Property DXGI_FORMAT_R16G16B16A16_SNORM As UInt32 = 13
            Public Shared ReadOnly Property DXGI_FORMAT_R16G16B16A16_SINT As UInt32 = 14
            Public Shared ReadOnly Property DXGI_FORMAT_R32G32_TYPELESS As UInt32 = 15
            Public Shared ReadOnly Property DXGI_FORMAT_R32G32_FLOAT As UInt32 = 16
            Public Shared ReadOnly Property DXGI_FORMAT_R32G32_UINT As UInt32 = 17
            Public Shared ReadOnly Property DXGI_FORMAT_R32G32_SINT As UInt32 = 18
            Public Shared ReadOnly Property DXGI_FORMAT_R32G8X24_TYPELESS As UInt32 = 19
            Public Shared ReadOnly Property DXGI_FORMAT_D32_FLOAT_S8X24_UINT As UInt32 = 20
            Public Shared ReadOnly Property DXGI_FORMAT_R32_FLOAT_X8X24_TYPELESS As UInt32 = 21
            Public Shared ReadOnly Property DXGI_FORMAT_X32_TYPELESS_G8X24_UINT As UInt32 = 22
            Public Shared ReadOnly Property DXGI_FORMAT_R10G10B10A2_TYPELESS As UInt32 = 23
            Public Shared ReadOnly Property DXGI_FORMAT_R10G10B10A2_UNORM As UInt32 = 24
            Public Shared ReadOnly Property DXGI_FORMAT_R10G10B10A2_UINT As UInt32 = 25
            Public Shared ReadOnly Property DXGI_FORMAT_R11G11B10_FLOAT As UInt32 = 26
            Public Shared ReadOnly Property DXGI_FORMAT_R8G8B8A8_TYPELESS As UInt32 = 27
            Public Shared ReadOnly Property DXGI_FORMAT_R8G8B8A8_UNORM As UInt32 = 28
            Public Shared ReadOnly Property DXGI_FORMAT_R8G8B8A8_UNORM_SRGB As UInt32 = 29
            Public Shared ReadOnly Property DXGI_FORMAT_R8G8B8A8_UINT As UInt32 = 30
            Public Shared ReadOnly Property DXGI_FORMAT_R8G8B8A8_SNORM As UInt32 = 31
            Public Shared ReadOnly Property DXGI_FORMAT_R8G8B8A8_SINT As UInt32 = 32
            Public Shared ReadOnly Property DXGI_FORMAT_R16G16_TYPELESS As UInt32 = 33
            Public Shared ReadOnly Property DXGI_FORMAT_R16G16_FLOAT As UInt32 = 34
            Public Shared ReadOnly Property DXGI_FORMAT_R16G16_UNORM As UInt32 = 35
            Public Shared ReadOnly Property DXGI_FORMAT_R16G16_UINT As UInt32 = 36
            Public Shared ReadOnly Property DXGI_FORMAT_R16G16_SNORM As UInt32 = 37
            Public Shared ReadOnly Property DXGI_FORMAT_R16G16_SINT As UInt32 = 38
            Public Shared ReadOnly Property DXGI_FORMAT_R32_TYPELESS As UInt32 = 39
            Public Shared ReadOnly Property DXGI_FORMAT_D32_FLOAT As UInt32 = 40
            Public Shared ReadOnly Property DXGI_FORMAT_R32_FLOAT As UInt32 = 41
            Public Shared ReadOnly Property DXGI_FORMAT_R32_UINT As UInt32 = 42
            Public Shared ReadOnly Property DXGI_FORMAT_R32_SINT As UInt32 = 43
            Public Shared ReadOnly Property DXGI_FORMAT_R24G8_TYPELESS As UInt32 = 44
            Public Shared ReadOnly Property DXGI_FORMAT_D24_UNORM_S8_UINT As UInt32 = 45
            Public Shared ReadOnly Property DXGI_FORMAT_R24_UNORM_X8_TYPELESS As UInt32 = 46
            Public Shared ReadOnly Property DXGI_FORMAT_X24_TYPELESS_G8_UINT As UInt32 = 47
            Public Shared ReadOnly Property DXGI_FORMAT_R8G8_TYPELESS As UInt32 = 48
            Public Shared ReadOnly Property DXGI_FORMAT_R8G8_UNORM As UInt32 = 49
            Public Shared ReadOnly Property DXGI_FORMAT_R8G8_UINT As UInt32 = 50
            Public Shared ReadOnly Property DXGI_FORMAT_R8G8_SNORM As UInt32 = 51
            Public Shared ReadOnly Property DXGI_FORMAT_R8G8_SINT As UInt32 = 52
            Public Shared ReadOnly Property DXGI_FORMAT_R16_TYPELESS As UInt32 = 53
            Public Shared ReadOnly Property DXGI_FORMAT_R16_FLOAT As UInt32 = 54
            Public Shared ReadOnly Property DXGI_FORMAT_D16_UNORM As UInt32 = 55
            Public Shared ReadOnly Property DXGI_FORMAT_R16_UNORM As UInt32 = 56
            Public Shared ReadOnly Property DXGI_FORMAT_R16_UINT As UInt32 = 57
            Public Shared ReadOnly Property DXGI_FORMAT_R16_SNORM As UInt32 = 58
            Public Shared ReadOnly Property DXGI_FORMAT_R16_SINT As UInt32 = 59
            Public Shared ReadOnly Property DXGI_FORMAT_R8_TYPELESS As UInt32 = 60
            Public Shared ReadOnly Property DXGI_FORMAT_R8_UNORM As UInt32 = 61
            Public Shared ReadOnly Property DXGI_FORMAT_R8_UINT As UInt32 = 62
            Public Shared ReadOnly Property DXGI_FORMAT_R8_SNORM As UInt32 = 63
            Public Shared ReadOnly Property DXGI_FORMAT_R8_SINT As UInt32 = 64
            Public Shared ReadOnly Property DXGI_FORMAT_A8_UNORM As UInt32 = 65
            Public Shared ReadOnly Property DXGI_FORMAT_R1_UNORM As UInt32 = 66
            Public Shared ReadOnly Property DXGI_FORMAT_R9G9B9E5_SHAREDEXP As UInt32 = 67
            Public Shared ReadOnly Property DXGI_FORMAT_R8G8_B8G8_UNORM As UInt32 = 68
            Public Shared ReadOnly Property DXGI_FORMAT_G8R8_G8B8_UNORM As UInt32 = 69
            Public Shared ReadOnly Property DXGI_FORMAT_BC1_TYPELESS As UInt32 = 70
            Public Shared ReadOnly Property DXGI_FORMAT_BC1_UNORM As UInt32 = 71
            Public Shared ReadOnly Property DXGI_FORMAT_BC1_UNORM_SRGB As UInt32 = 72
            Public Shared ReadOnly Property DXGI_FORMAT_BC2_TYPELESS As UInt32 = 73
            Public Shared ReadOnly Property DXGI_FORMAT_BC2_UNORM As UInt32 = 74
            Public Shared ReadOnly Property DXGI_FORMAT_BC2_UNORM_SRGB As UInt32 = 75
            Public Shared ReadOnly Property DXGI_FORMAT_BC3_TYPELESS As UInt32 = 76
            Public Shared ReadOnly Property DXGI_FORMAT_BC3_UNORM As UInt32 = 77
            Public Shared ReadOnly Property DXGI_FORMAT_BC3_UNORM_SRGB As UInt32 = 78
            Public Shared ReadOnly Property DXGI_FORMAT_BC4_TYPELESS As UInt32 = 79
            Public Shared ReadOnly Property DXGI_FORMAT_BC4_UNORM As UInt32 = 80
            Public Shared ReadOnly Property DXGI_FORMAT_BC4_SNORM As UInt32 = 81
            Public Shared ReadOnly Property DXGI_FORMAT_BC5_TYPELESS As UInt32 = 82
            Public Shared ReadOnly Property DXGI_FORMAT_BC5_UNORM As UInt32 = 83
            Public Shared ReadOnly Property DXGI_FORMAT_BC5_SNORM As UInt32 = 84
            Public Shared ReadOnly Property DXGI_FORMAT_B5G6R5_UNORM As UInt32 = 85
            Public Shared ReadOnly Property DXGI_FORMAT_B5G5R5A1_UNORM As UInt32 = 86
            Public Shared ReadOnly Property DXGI_FORMAT_B8G8R8A8_UNORM As UInt32 = 87
            Public Shared ReadOnly Property DXGI_FORMAT_B8G8R8X8_UNORM As UInt32 = 88
            Public Shared ReadOnly Property DXGI_FORMAT_R10G10B10_XR_BIAS_A2_UNORM As UInt32 = 89
            Public Shared ReadOnly Property DXGI_FORMAT_B8G8R8A8_TYPELESS As UInt32 = 90
            Public Shared ReadOnly Property DXGI_FORMAT_B8G8R8A8_UNORM_SRGB As UInt32 = 91
            Public Shared ReadOnly Property DXGI_FORMAT_B8G8R8X8_TYPELESS As UInt32 = 92
            Public Shared ReadOnly Property DXGI_FORMAT_B8G8R8X8_UNORM_SRGB As UInt32 = 93
            Public Shared ReadOnly Property DXGI_FORMAT_BC6H_TYPELESS As UInt32 = 94
            Public Shared ReadOnly Property DXGI_FORMAT_BC6H_UF16 As UInt32 = 95
            Public Shared ReadOnly Property DXGI_FORMAT_BC6H_SF16 As UInt32 = 96
            Public Shared ReadOnly Property DXGI_FORMAT_BC7_TYPELESS As UInt32 = 97
            Public Shared ReadOnly Property DXGI_FORMAT_BC7_UNORM As UInt32 = 98
            Public Shared ReadOnly Property DXGI_FORMAT_BC7_UNORM_SRGB As UInt32 = 99
            Public Shared ReadOnly Property DXGI_FORMAT_AYUV As UInt32 = 100
            Public Shared ReadOnly Property DXGI_FORMAT_Y410 As UInt32 = 101
            Public Shared ReadOnly Property DXGI_FORMAT_Y416 As UInt32 = 102
            Public Shared ReadOnly Property DXGI_FORMAT_NV12 As UInt32 = 103
            Public Shared ReadOnly Property DXGI_FORMAT_P010 As UInt32 = 104
            Public Shared ReadOnly Property DXGI_FORMAT_P016 As UInt32 = 105
            Public Shared ReadOnly Property DXGI_FORMAT_420_OPAQUE As UInt32 = 106
            Public Shared ReadOnly Property DXGI_FORMAT_YUY2 As UInt32 = 107
            Public Shared ReadOnly Property DXGI_FORMAT_Y210 As UInt32 = 108
            Public Shared ReadOnly Property DXGI_FORMAT_Y216 As UInt32 = 109
            Public Shared ReadOnly Property DXGI_FORMAT_NV11 As UInt32 = 110
            Public Shared ReadOnly Property DXGI_FORMAT_AI44 As UInt32 = 111
            Public Shared ReadOnly Property DXGI_FORMAT_IA44 As UInt32 = 112
            Public Shared ReadOnly Property DXGI_FORMAT_P8 As UInt32 = 113
            Public Shared ReadOnly Property DXGI_FORMAT_A8P8 As UInt32 = 114
            Public Shared ReadOnly Property DXGI_FORMAT_B4G4R4A4_UNORM As UInt32 = 115
            Public Shared ReadOnly Property DXGI_FORMAT_P208 As UInt32 = 130
            Public Shared ReadOnly Property DXGI_FORMAT_V208 As UInt32 = 131
            Public Shared ReadOnly Property DXGI_FORMAT_V408 As UInt32 = 132
            Public Shared ReadOnly Property DXGI_FORMAT_SAMPLER_FEEDBACK_MIN_MIP_OPAQUE As UInt32 = 189
            Public Shared ReadOnly Property DXGI_FORMAT_SAMPLER_FEEDBACK_MIP_REGION_USED_OPAQUE As UInt32 = 190
            ''' <summary>
            ''' This is UInt32.MaxValue (&amp;HFFFFFFFF). The UI suffix keeps the literal in the
            ''' unsigned range.
            ''' </summary>
            Public Shared ReadOnly Property DXGI_FORMAT_FORCE_UINT As UInt32 = 4294967295UI
        End Class
        ''' <summary>
        ''' The resource dimension is written in the DX10 extended header, next to the DXGI format.
        ''' </summary>
        Public Class D3D10_RESOURCE_DIMENSION
            Public Shared ReadOnly Property D3D10_RESOURCE_DIMENSION_UNKNOWN As UInt32 = 0
            Public Shared ReadOnly Property D3D10_RESOURCE_DIMENSION_BUFFER As UInt32 = 1
            Public Shared ReadOnly Property D3D10_RESOURCE_DIMENSION_TEXTURE1D As UInt32 = 2
            ''' <summary>
            ''' An ordinary 2D texture uses the value 3 here.
            ''' </summary>
            Public Shared ReadOnly Property D3D10_RESOURCE_DIMENSION_TEXTURE2D As UInt32 = 3
            Public Shared ReadOnly Property D3D10_RESOURCE_DIMENSION_TEXTURE3D As UInt32 = 4
        End Class
    End Class

    ''' <summary>
    ''' This is a ReadOnly field rather than a Const, so it is assigned once at type initialization
    ''' and read from the field at run time. The value lies 0.0000005 below 0.5.
    ''' </summary>
    Public Shared ReadOnly SingularityThreshold As Double = 0.4999995
    ''' <summary>
    ''' 180 / π ≈ 57.29578. Multiplying radians by it gives degrees: for example, (π / 2) ×
    ''' RadToDegree = 90.
    ''' </summary>
    Public Shared ReadOnly RadToDegree As Double = 180 / Math.PI

    ''' <summary>
    ''' These backing fields are private, and only getters expose them, so no code outside the class
    ''' can change the class names.
    ''' </summary>
    Private Shared _ShaderCache As String = "ShaderCache"
    Private Shared _Texture2D As String = "Texture2D"

    ''' <summary>
    ''' The three skeletal names must be declared above _SkeletalMeshClasses, because that array
    ''' reads them through their properties during initialization.
    ''' </summary>
    Private Shared _SkeletalMesh As String = "SkeletalMesh"
    Private Shared _SkeletalMeshSkeleton As String = "SkeletalMeshSkeleton"
    Private Shared _ThiefSkeletalMesh As String = "ThiefSkeletalMesh"
    ''' <summary>
    ''' The array reads the public properties, which return these backing fields. Moving it above
    ''' the fields would leave Nothing in all three slots.
    ''' </summary>
    Private Shared _SkeletalMeshClasses As IEnumerable(Of String) = {SkeletalMesh, SkeletalMeshSkeleton, ThiefSkeletalMesh}

    Private Shared _StaticMesh As String = "StaticMesh"
    Private Shared _Material As String = "Material"
    Private Shared _MaterialInstanceConstant As String = "MaterialInstanceConstant"

    Public Shared ReadOnly Property ShaderCache As String
        Get
            Return _ShaderCache
        End Get
    End Property

    Public Shared ReadOnly Property Texture2D As String
        Get
            Return _Texture2D
        End Get
    End Property

    Public Shared ReadOnly Property SkeletalMesh As String
        Get
            Return _SkeletalMesh
        End Get
    End Property

    Public Shared ReadOnly Property SkeletalMeshSkeleton As String
        Get
            Return _SkeletalMeshSkeleton
        End Get
    End Property

    Public Shared ReadOnly Property ThiefSkeletalMesh As String
        Get
            Return _ThiefSkeletalMesh
        End Get
    End Property

    ''' <summary>
    ''' The getter returns the same three-element array every time. Its entries are in the same
    ''' order as DefaultSkeletalMeshGroupPaths, so index i in one matches index i in the other.
    ''' </summary>
    Public Shared ReadOnly Property SkeletalMeshClasses As IEnumerable(Of String)
        Get
            Return _SkeletalMeshClasses
        End Get
    End Property

    Public Shared ReadOnly Property StaticMesh As String
        Get
            Return _StaticMesh
        End Get
    End Property

    Public Shared ReadOnly Property Material As String
        Get
            Return _Material
        End Get
    End Property

    Public Shared ReadOnly Property MaterialInstanceConstant As String
        Get
            Return _MaterialInstanceConstant
        End Get
    End Property

    ''' <summary>
    ''' The seven supported classes are Texture2D, the three skeletal-mesh variants, StaticMesh,
    ''' Material and MaterialInstanceConstant. ShaderCache is not included. All the backing fields
    ''' it reads are declared above, as the initialization order requires.
    ''' </summary>
    Private Shared _SupportedClasses As IEnumerable(Of String) = {
        Texture2D,
        SkeletalMesh,
        SkeletalMeshSkeleton,
        ThiefSkeletalMesh,
        StaticMesh,
        Material,
        MaterialInstanceConstant
    }
    Public Shared ReadOnly Property SupportedClasses As IEnumerable(Of String)
        Get
            Return _SupportedClasses
        End Get
    End Property

    ''' <summary>
    ''' TextureSet appears only in this list; it is not in the general texture reference list below.
    ''' </summary>
    Private Shared _MaterialTextureSetReferenceClassNames As IEnumerable(Of String) = {
		"TextureSet"
	}

    ''' <summary>
    ''' TextureCube appears both here and in the general texture reference list, so a class name can
    ''' match both lists.
    ''' </summary>
    Private Shared _MaterialTextureCubeReferenceClassNames As IEnumerable(Of String) = {
		"TextureCube"
	}

    ''' <summary>
    ''' The first entry is read through the Texture2D property, so this array must stay below
    ''' _Texture2D. The other entries are literal strings.
    ''' </summary>
    Private Shared _MaterialTextureReferenceClassNames As IEnumerable(Of String) = {
		Texture2D,
		"TextureCube",
		"TextureRenderTarget2D",
		"TextureRenderTargetCube",
		"TextureFlipBook",
		"Texture2DArray",
		"TextureMovie",
		"LightMapTexture2D",
		"TextureRenderTarget2D_PostProcess",
		"TextureProFXChild",
		"TextureProFXParent",
		"YRayTexture",
		"MwyTextureAd2D",
		"TextureMovieDivx",
		"TextureMovieWMV",
		"Texture3D",
		"SubstanceAirTexture2D"
	}
    ''' <summary>
    ''' Each of the three reference lists is exposed read-only as IEnumerable, and each getter
    ''' returns its backing array.
    ''' </summary>
    Public Shared ReadOnly Property MaterialTextureSetReferenceClassNames As IEnumerable(Of String)
        Get
            Return _MaterialTextureSetReferenceClassNames
        End Get
    End Property
    Public Shared ReadOnly Property MaterialTextureCubeReferenceClassNames As IEnumerable(Of String)
        Get
            Return _MaterialTextureCubeReferenceClassNames
        End Get
    End Property
    Public Shared ReadOnly Property MaterialTextureReferenceClassNames As IEnumerable(Of String)
        Get
            Return _MaterialTextureReferenceClassNames
        End Get
    End Property

    ''' <summary>
    ''' Both placeholders are non-empty strings, not Nothing. A test with IsNothing or
    ''' String.IsNullOrEmpty will not match them; compare against these properties instead.
    ''' </summary>
    Private Shared _None As String = "None"
    Private Shared _Null As String = "[Null]"
    ''' <summary>
    ''' This returns "None", the plain word.
    ''' </summary>
    Public Shared ReadOnly Property None As String
        Get
            Return _None
        End Get
    End Property
    ''' <summary>
    ''' This returns "[Null]", square brackets included.
    ''' </summary>
    Public Shared ReadOnly Property Null As String
        Get
            Return _Null
        End Get
    End Property

End Class
