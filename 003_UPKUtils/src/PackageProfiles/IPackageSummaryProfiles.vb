Imports UPK.Utils.Adapters.Objects.Properties.Tags
Imports UPK.Utils.Packages
Imports UPK.Utils.Packages.Info

Namespace PackageProfiles
    ''' <summary>
    ''' Per-release switches for the package summary, grouped into header, Midway and array
    ''' sub-profiles. Each Has flag says whether a field is present. Each UnknownByteCount value is
    ''' a number of bytes at that point, not a flag.
    ''' </summary>
    Public Interface IPackageSummaryProfile
        Inherits IProfile
        'ok!
        ReadOnly Property Header As IPackageSummaryHeaderProfile

        'ok!
        ReadOnly Property Midway As IPackageSummaryMidwayProfile

        'ok!
        ReadOnly Property Arrays As IPackageSummaryArraysProfile

        'ok!
        ReadOnly Property HasDependsOffset As Boolean

        'ok!
        ReadOnly Property HasSerializedOffset As Boolean

        'ok!
        ReadOnly Property HasSerializedOffset64 As Boolean

        'ok!
        ReadOnly Property UnknownByteCount_AfterSerializedOffset As Integer

        'ok!
        ReadOnly Property HasUnknownInt32_BeforeGuid As Boolean

        'a partir do minversion 543 fica skippado porem nao eh nulo/vazio
        'ok!
        ReadOnly Property HasGuid As Boolean

        'ok!
        ReadOnly Property HasGenerations As Boolean

        'o generation guid é ignorado!
        'ok!
        ReadOnly Property HasGenerationsGuid As Boolean

        'ok!
        ReadOnly Property UnknownByteCount_AfterGenerations As Integer

        'ok!
        'UT4 Version
        ReadOnly Property HasEngineVersion As Boolean

        'ok!
        'BioShock Version
        ReadOnly Property HasCookerVersion As Boolean

        'ok!
        ReadOnly Property UnknownByteCount_AfterCookerVersion As Integer

        'ok!
        ReadOnly Property HasFStringDictionary_AfterCookerVersion As Boolean

        'ok!
        ReadOnly Property UnknownByteCount_AfterFStringDictionary As Integer

        'ok!
        ReadOnly Property HasCompressionFlagsAndChunks As Boolean

        'ok!
        ReadOnly Property UnknownByteCount_AfterCompressionChunkDefinitions As Integer

        'o nome quando existe, é sempre zero nos packages oficiais do jogo!
        'ok!
        ReadOnly Property HasPackageName As Boolean

        '{PS3 Package} PSF (Playstation File)
        'ok!
        ReadOnly Property HasPSFTable As Boolean

        'ok!
        ReadOnly Property HasBulkDataTable As Boolean

    End Interface

    ''' <summary>
    ''' Magic ... till Name Count
    ''' </summary>
    Public Interface IPackageSummaryHeaderProfile
        Inherits IProfile

        ''' <summary>
        ''' From: AFTER _MiniVersion ( Licensee Version - Version )
        ''' To: BEFORE _HeaderSize ( int32 )
        ''' </summary>
        ReadOnly Property UnknownByteCount_AfterLicenseeVersion As Integer

        ''' <summary>
        ''' From: AFTER _HeaderSize ( int32 )
        ''' To: BEFORE _PackageName ( PackageName )
        ''' </summary>
        ReadOnly Property HasHeaderSize As Boolean
        ''' <summary>
        ''' A byte count, not a flag. It is separate from HasHeaderSize above.
        ''' </summary>
        ReadOnly Property UnknownByteCount_AfterHeaderSize As Integer

        ''' <summary>
        ''' From: BEFORE NameCount ( int32 )
        ''' </summary>
        ReadOnly Property HasPackageGroup As Boolean

        ''' <summary>
        ''' From: BEFORE NameCount ( int32 )
        ''' </summary>
        ReadOnly Property HasUnknownInt32_AfterPackageFlags As Boolean

        ''' <summary>
        ''' From: AFTER Package Flags ( uint32 )
        ''' To: BEFORE Name Count ( int32 )
        ''' </summary>
        ReadOnly Property HasUnknownInt32_AfterPackageFlagsIfPackageFlag As UInt32

    End Interface

    ''' <summary>
    ''' Summary fields kept apart for Midway engine packages.
    ''' </summary>
    Public Interface IPackageSummaryMidwayProfile
        Inherits IProfile

        ReadOnly Property IsMidwayEngine As Boolean

        ReadOnly Property HasUnknownInt32 As Boolean

        ReadOnly Property HasUnknownInt32_2 As Boolean

        ''' <summary>
        ''' A version threshold paired with the unknown Int32 flags above. It is a version, not a
        ''' byte count.
        ''' </summary>
        ReadOnly Property UnknownInt32MinVersion As Integer

        'are extra counts of elements "none" "none" "none"?
        ReadOnly Property HasUnknownGuid As Boolean

    End Interface

    ''' <summary>
    ''' Layout switches for the name, import and export table entries of the summary.
    ''' </summary>
    Public Interface IPackageSummaryArraysProfile
        Inherits IProfile

        'Number of times the LevelName appears in the Names Table?
        'Seek=conditional! i have no idea...
        ReadOnly Property HasObfuscatedNameCountIfPackageFlag As UInt32

        ''' <summary>
        ''' When set, table offsets are 64-bit values.
        ''' </summary>
        ReadOnly Property HasOffsets64 As Boolean

        'BB back stage has unknown bytes here...
        ReadOnly Property UnknownByteCount_AfterExportArray As Integer
        ''' <summary>
        ''' These are byte counts, not flags.
        ''' </summary>
        ReadOnly Property UnknownByteCount_AfterImportArray As Integer
        ReadOnly Property MidwayByteCount_AfterImportArray As Integer
        ''' <summary>
        ''' The version threshold for MidwayByteCount_AfterImportArray. It is kept apart from the
        ''' byte count itself.
        ''' </summary>
        ReadOnly Property MidwayByteCount_AfterImportArrayMinVersion As Integer

    End Interface

End Namespace
