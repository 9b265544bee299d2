
' Three profile classes turn a PackageProfileId into layout settings for reading an Unreal package
' file summary: which header fields are present, how many unknown bytes to skip after the import
' and export arrays, whether object offsets are 64-bit, and which Midway-specific fields appear.
' Each constructor passes the id and a profile name to ProfileBase. It then switches on GameId,
' changing only the fields that differ from their zero or False defaults, and sets IsSupported.
' The values are fixed after construction and exposed through read-only interface properties.
' ArePropertiesEqual compares two profiles of the same kind field by field.
Namespace PackageProfiles
    ''' <remarks>No nested reader profiles</remarks>
    Public Class PackageSummaryArraysProfile : Inherits ProfileBase : Implements IPackageSummaryArraysProfile

        ''' <summary>
        ''' These fields start at 0 or False, and each game branch below assigns only the ones its
        ''' layout needs. A profile with no matching branch therefore reads no extra bytes and uses
        ''' 32-bit offsets.
        ''' </summary>
        Private _HasObfuscatedNameCountIfPackageFlag As UInt32, _HasOffsets64 As Boolean
        Private _UnknownByteCount_AfterExportArray As Integer, _UnknownByteCount_AfterImportArray As Integer

        ''' <summary>
        ''' The midway byte count and its minimum version are always assigned together in the same
        ''' branch. This class stores the threshold and does not compare it against anything.
        ''' </summary>
        Private _MidwayByteCount_AfterImportArray As Integer, _MidwayByteCount_AfterImportArrayMinVersion As Integer

        ' unpack data size for array lengths and object offsets
        Private Shared _intSize As Integer = 4, _int16Size As Integer = 2, _int32Size As Integer = 4, _int64Size As Integer = 8, _floatSize As Integer = 4

        ''' <summary>Creates a ProfileBase with default field values for the Generic Profile (Dishonored PC).</summary>
        Public Sub New()
            ' The Dishonored PC id does not go through the game switch, so every layout field
            ' keeps its default and no extra bytes or 64-bit offsets apply.
            MyBase.New(PackageProfileId.CreateDishonoredPC(), "PackageSummaryArrays")
        End Sub

        ''' <summary>Creates a PackageSummaryArraysProfile from the requested PackageProfileId.</summary>
        Public Sub New(profile As PackageProfileId)
            MyBase.New(profile, "PackageSummaryArrays")

            ' IsSupported starts False, but every branch assigns it. Case Else turns it on, so
            ' only the Tera profiles can end up unsupported.
            IsSupported = False ' default false, specific profiles turn this on
            Select Case profile.GameId
                ' Worked size: 3 × _intSize + 4 × _int64Size = 3 × 4 + 4 × 8 = 12 + 32 = 44 bytes
                ' to skip after the import array.
                Case GameId.MK_MortalKombatX_V677_L157
                    ' OBJECT OFFSETS ARE 64 BIT!
                    _HasOffsets64 = True

                    ' 3 int32 fields and 4 int64 fields follow the import array
                    _UnknownByteCount_AfterImportArray = 3 * _intSize + 4 * _int64Size

                    IsSupported = True
                Case GameId.Injustice2_V732_L157
                    ' object offsets are 64 bit
                    _HasOffsets64 = True

                    ' one int32 follows the import array
                    _UnknownByteCount_AfterImportArray = _int32Size

                    IsSupported = True
                ' MK11 changes only the offset width. Both unknown byte counts and the midway pair
                ' stay 0.
                Case GameId.MortalKombat11_v769L157
                    ' object offsets are 64 bit
                    _HasOffsets64 = True

                    IsSupported = True
                ' Both APB licensee variants share one layout: 1 × 4 + 5 × 4 = 24 bytes after the
                ' export array. This is the only branch that sets the after-export count.
                Case GameId.APB_V547_L31, GameId.APB_V547_L32
                    ' one int32 and five floats follow the export array
                    _UnknownByteCount_AfterExportArray = 1 * _int32Size + 5 * _floatSize

                    IsSupported = True

                ' The Vs DC Universe and Komplete Edition branches produce identical settings: 4
                ' bytes after the import array, plus a 4-byte midway count with threshold 16.
                Case GameId.MK_MortalKombatVsDCUniverse_V402_L30
                    ' HasUnknownInt32_AfterImportArray
                    ' HasUnknownInt32_AfterImportArrayMinVersion: 16
                    _UnknownByteCount_AfterImportArray = _intSize
                    _MidwayByteCount_AfterImportArray = _intSize
                    _MidwayByteCount_AfterImportArrayMinVersion = 16

                    IsSupported = True
                Case GameId.MK_MortalKombatKompleteEdition_V472_L46
                    ' HasUnknownInt32_AfterImportArray
                    ' HasUnknownInt32_AfterImportArrayMinVersion: 16
                    _UnknownByteCount_AfterImportArray = _intSize
                    _MidwayByteCount_AfterImportArray = _intSize
                    _MidwayByteCount_AfterImportArrayMinVersion = 16

                    IsSupported = True
                ' Worked size: 6 × _int32Size = 6 × 4 = 24 bytes after the import array, together
                ' with the same 4-byte, version-16 midway pair as the other MK titles.
                Case GameId.MK_Injustice_V573_L49
                    ' six int32 fields follow the import array
                    _UnknownByteCount_AfterImportArray = 6 * _int32Size

                    ' HasUnknownInt32_AfterImportArrayMinVersion: 16
                    _MidwayByteCount_AfterImportArray = _intSize
                    _MidwayByteCount_AfterImportArrayMinVersion = 16

                    IsSupported = True
                ' Wheelman sets only the midway pair, with threshold 23, so its plain after-import
                ' count stays 0.
                Case GameId.Wheelman_V390_L32
                    ' HasUnknownInt32_AfterImportArray
                    ' HasUnknownInt32_AfterImportArrayMinVersion: 23
                    _MidwayByteCount_AfterImportArray = _intSize
                    _MidwayByteCount_AfterImportArrayMinVersion = 23

                    IsSupported = True
                Case GameId.Strangle_V375_L25
                    ' HasUnknownInt32_AfterImportArray
                    _UnknownByteCount_AfterImportArray = _intSize

                    IsSupported = True
                ' Both Tera profiles store PKG_Cooked as a package flag value. Their support
                ' follows the PackageProfile.SupportedUntestedProfiles setting instead of being
                ' fixed to True.
                Case GameId.Tera_V574_L9_10
                    _HasObfuscatedNameCountIfPackageFlag = UConstants.PackageFlags.PKG_Cooked
                    IsSupported = PackageProfile.SupportedUntestedProfiles
                Case GameId.Tera_V610_L13_14
                    _HasObfuscatedNameCountIfPackageFlag = UConstants.PackageFlags.PKG_Cooked
                    IsSupported = PackageProfile.SupportedUntestedProfiles
                ' Unlisted games are treated as supported, with every layout value at its default.
                Case Else
                    IsSupported = True
            End Select
        End Sub

        ' shared fields
        Public ReadOnly Property HasObfuscatedNameCountIfPackageFlag As UInt32 Implements IPackageSummaryArraysProfile.HasObfuscatedNameCountIfPackageFlag
            Get
                Return _HasObfuscatedNameCountIfPackageFlag
            End Get
        End Property

        ''' <summary>
        ''' True only for the MKX, Injustice 2 and MK11 profiles.
        ''' </summary>
        Public ReadOnly Property HasOffsets64 As Boolean Implements IPackageSummaryArraysProfile.HasOffsets64
            Get
                Return _HasOffsets64
            End Get
        End Property

        ''' <summary>
        ''' Nonzero only for the APB profiles, where it is 24.
        ''' </summary>
        Public ReadOnly Property UnknownByteCount_AfterExportArray As Integer Implements IPackageSummaryArraysProfile.UnknownByteCount_AfterExportArray
            Get
                Return _UnknownByteCount_AfterExportArray
            End Get
        End Property

        ''' <summary>
        ''' Nonzero values in this class: 44 (MKX), 24 (Injustice), and 4 (Injustice 2, the two MK
        ''' Midway titles, Strangle).
        ''' </summary>
        Public ReadOnly Property UnknownByteCount_AfterImportArray As Integer Implements IPackageSummaryArraysProfile.UnknownByteCount_AfterImportArray
            Get
                Return _UnknownByteCount_AfterImportArray
            End Get
        End Property

        ''' <summary>
        ''' Either 0 or 4 bytes. It is 4 only for the two MK Midway titles, Injustice and Wheelman.
        ''' </summary>
        Public ReadOnly Property MidwayByteCount_AfterImportArray As Integer Implements IPackageSummaryArraysProfile.MidwayByteCount_AfterImportArray
            Get
                Return _MidwayByteCount_AfterImportArray
            End Get
        End Property

        Public ReadOnly Property MidwayByteCount_AfterImportArrayMinVersion As Integer Implements IPackageSummaryArraysProfile.MidwayByteCount_AfterImportArrayMinVersion
            Get
                Return _MidwayByteCount_AfterImportArrayMinVersion
            End Get
        End Property

        Public Overrides Function ArePropertiesEqual(other As IProfile) As Boolean
            ' DirectCast throws InvalidCastException when other does not implement
            ' IPackageSummaryArraysProfile. If other is Nothing, the member access below throws
            ' NullReferenceException.
            Dim ps = DirectCast(other, IPackageSummaryArraysProfile)

            ' Checks stop at the first differing property. The profile id and IsSupported are not
            ' compared, so two different games with the same layout count as equal.
            If Not Me.HasObfuscatedNameCountIfPackageFlag = ps.HasObfuscatedNameCountIfPackageFlag Then
                Return False
            End If

            If Not Me.HasOffsets64 = ps.HasOffsets64 Then
                Return False
            End If

            If Not Me.UnknownByteCount_AfterExportArray = ps.UnknownByteCount_AfterExportArray Then
                Return False
            End If

            If Not Me.UnknownByteCount_AfterImportArray = ps.UnknownByteCount_AfterImportArray Then
                Return False
            End If

            If Not Me.MidwayByteCount_AfterImportArray = ps.MidwayByteCount_AfterImportArray Then
                Return False
            End If

            If Not Me.MidwayByteCount_AfterImportArrayMinVersion = ps.MidwayByteCount_AfterImportArrayMinVersion Then
                Return False
            End If

            ' Reached only when all six layout properties match.
            Return True
        End Function

    End Class

    ''' <remarks>No nested reader profiles</remarks>
    Public Class PackageSummaryHeaderProfile : Inherits ProfileBase : Implements IPackageSummaryHeaderProfile

        ''' <summary>
        ''' The byte counts give how many bytes to skip at fixed points in the header, and the
        ''' Boolean fields record whether a field is present. The UInt32 field holds a package flag
        ''' value rather than a count.
        ''' </summary>
        Private _UnknownByteCount_AfterLicenseeVersion As Integer
        Private _HasHeaderSize As Boolean
        Private _HasPackageGroup As Boolean
        Private _HasUnknownInt32_AfterPackageFlagsIfPackageFlag As UInt32
        Private _HasUnknownInt32_AfterPackageFlags As Boolean
        Private _UnknownByteCount_AfterHeaderSize As Integer

        ' unpack data size for array lengths and object offsets
        Private Shared _intSize As Integer = 4, _int16Size As Integer = 2, _int32Size As Integer = 4, _int64Size As Integer = 8, _floatSize As Integer = 4

        ''' <summary>Creates a ProfileBase with default field values for the Generic Profile (Dishonored PC).</summary>
        Public Sub New()
            ' Both presence flags are set True, which matches what the version gates in the other
            ' constructor give for any FileVersion of 269 or more.
            MyBase.New(PackageProfileId.CreateDishonoredPC(), "PackageSummaryHeader")
            _HasHeaderSize = True
            _HasPackageGroup = True
        End Sub

        ''' <summary>Creates a PackageSummaryHeaderProfile from the requested PackageProfileId.</summary>
        Public Sub New(profile As PackageProfileId)
            MyBase.New(profile, "PackageSummaryHeader")

            ' fields which changed over the lifetime of Unreal Engine 3
            If profile.FileVersion >= 249 Then
                ' The header size field is present from file version 249 onward.
                _HasHeaderSize = True
            End If
            If profile.FileVersion >= 269 Then
                ' The package group is present from version 269. For example, FileVersion 260 gets
                ' a header size but no package group, while 300 gets both, unless a game branch
                ' below clears them.
                _HasPackageGroup = True
            End If

            ' The version gates above run before this switch, so game branches can override them.
            ' The FileVersion check at the end runs after the switch and overrides every branch.
            IsSupported = False ' default false, specific profiles turn this on
            Select Case profile.GameId
                ' Dirty Bomb is explicitly unsupported. The assignment repeats the default but
                ' keeps the Case from falling into Case Else.
                Case GameId.DirtyBomb_v868L9
                    IsSupported = False
                ' Worked size: 2 × _int32Size = 2 × 4 = 8 bytes after the licensee version.
                Case GameId.TomClancyR6Vegas2_V241_L71
                    ' HasUnknownInt32 x2
                    _UnknownByteCount_AfterLicenseeVersion = 2 * _int32Size
                    IsSupported = True
                Case GameId.Huxley_V402_L10
                    ' HasUnknownInt32
                    _UnknownByteCount_AfterLicenseeVersion = 1 * _int32Size
                    IsSupported = True
                Case GameId.Huxley_V491_L13_16
                    ' HasUnknownInt32
                    _UnknownByteCount_AfterLicenseeVersion = 1 * _int32Size
                    IsSupported = True
                Case GameId.Huxley_V496_L16
                    ' HasUnknownInt32
                    _UnknownByteCount_AfterLicenseeVersion = 1 * _int32Size
                    IsSupported = True
                ' _int32Size + _intSize = 4 + 4 = 8 bytes, because both sizes are 4. This equals
                ' two int32 values, as the comment says.
                Case GameId.Huxley_V496_L17_21
                    ' HasUnknownInt32 x2
                    _UnknownByteCount_AfterLicenseeVersion = 1 * _int32Size + 1 * _intSize
                    IsSupported = True
                Case GameId.Huxley_V496_L22_23
                    ' HasUnknownInt32 x2
                    _UnknownByteCount_AfterLicenseeVersion = 1 * _int32Size + 1 * _intSize
                    IsSupported = True
                Case GameId.Transformers_V511_L145
                    ' HasUnknownInt32
                    _UnknownByteCount_AfterLicenseeVersion = 1 * _int32Size
                    IsSupported = True
                Case GameId.Transformers_V511_L144
                    ' HasUnknownInt32
                    _UnknownByteCount_AfterLicenseeVersion = 1 * _int32Size
                    IsSupported = True
                Case GameId.Transformers_V537_L174
                    ' HasUnknownInt32
                    _UnknownByteCount_AfterLicenseeVersion = 1 * _int32Size
                    IsSupported = True
                ' Worked size: 1 × 4 + 4 × 4 = 4 + 16 = 20 bytes after the licensee version, the
                ' largest count set in this class.
                Case GameId.Transformers_V846_L181_OverrideV566
                    ' HasUnknownInt32, followed by an extra stream of 4 int32 values
                    _UnknownByteCount_AfterLicenseeVersion = 1 * _int32Size + 4 * _int32Size
                    IsSupported = True
                Case GameId.MortalOnline_V678_L32771
                    ' HasUnknownInt32
                    _UnknownByteCount_AfterLicenseeVersion = 1 * _int32Size
                    IsSupported = True
                Case GameId.Bioshock3_V727_L75, GameId.Bioshock3_V727_L78
                    ' HasUnknownInt32
                    _UnknownByteCount_AfterLicenseeVersion = 1 * _int32Size
                    IsSupported = True
                ' Assigning Nothing to a UInt32 stores 0, so Gigantic keeps the extra int32 flag
                ' on with a flag value of 0. The Mass Effect profiles below use PKG_Cooked
                ' instead.
                Case GameId.Gigantic_V867_L9
                    ' HasUnknownInt32_AfterPackageFlags
                    ' HasUnknownInt32_AfterPackageFlagsIfPackageFlag: 0
                    _HasUnknownInt32_AfterPackageFlags = True
                    _HasUnknownInt32_AfterPackageFlagsIfPackageFlag = Nothing

                    IsSupported = True
                ' Mass Effect 3 and its LE version differ only in GameId. Their settings are
                ' identical.
                Case GameId.MassEffect3_V684_L194
                    ' HasUnknownInt32_AfterPackageFlags
                    ' HasUnknownInt32_AfterPackageFlagsIfPackageFlag: PKG_Cooked
                    _HasUnknownInt32_AfterPackageFlags = True
                    _HasUnknownInt32_AfterPackageFlagsIfPackageFlag = UConstants.PackageFlags.PKG_Cooked

                    IsSupported = True
                Case GameId.MassEffectLE3_V685_L205
                    ' HasUnknownInt32_AfterPackageFlags
                    ' HasUnknownInt32_AfterPackageFlagsIfPackageFlag: PKG_Cooked
                    _HasUnknownInt32_AfterPackageFlags = True
                    _HasUnknownInt32_AfterPackageFlagsIfPackageFlag = UConstants.PackageFlags.PKG_Cooked

                    IsSupported = True
                Case GameId.Injustice2_V732_L157
                    ' no package group
                    _HasPackageGroup = Nothing

                    IsSupported = True
                Case GameId.MortalKombat11_v769L157
                    ' HasUnknownInt32 x2 after the header size
                    _UnknownByteCount_AfterHeaderSize = 2 * _int32Size

                    ' This clears the package group regardless of the version gate, as for
                    ' Injustice 2.
                    _HasPackageGroup = Nothing

                    IsSupported = True
                Case Else
                    ' profile is supported by default
                    IsSupported = True
            End Select

            ' a package without a file version is never supported
            If profile.FileVersion = 0 Then
                ' Because this runs after the switch, a FileVersion of 0 makes any game
                ' unsupported, including those whose branch set True.
                IsSupported = False
            End If
        End Sub

        Public ReadOnly Property UnknownByteCount_AfterLicenseeVersion As Integer Implements IPackageSummaryHeaderProfile.UnknownByteCount_AfterLicenseeVersion
            Get
                Return _UnknownByteCount_AfterLicenseeVersion
            End Get
        End Property

        ''' <summary>
        ''' Derived from the version gate except in the parameterless constructor, which forces it
        ''' True.
        ''' </summary>
        Public ReadOnly Property HasHeaderSize As Boolean Implements IPackageSummaryHeaderProfile.HasHeaderSize
            Get
                Return _HasHeaderSize
            End Get
        End Property

        ''' <summary>
        ''' False for Injustice 2 and MK11 whatever their file version, and otherwise follows the
        ''' 269 gate.
        ''' </summary>
        Public ReadOnly Property HasPackageGroup As Boolean Implements IPackageSummaryHeaderProfile.HasPackageGroup
            Get
                Return _HasPackageGroup
            End Get
        End Property

        ''' <summary>
        ''' Meaningful together with HasUnknownInt32_AfterPackageFlags. A value of 0 with that flag
        ''' True (Gigantic) differs from 0 with the flag False.
        ''' </summary>
        Public ReadOnly Property HasUnknownInt32_AfterPackageFlagsIfPackageFlag As UInt32 Implements IPackageSummaryHeaderProfile.HasUnknownInt32_AfterPackageFlagsIfPackageFlag
            Get
                Return _HasUnknownInt32_AfterPackageFlagsIfPackageFlag
            End Get
        End Property

        ' shared field
        Public ReadOnly Property HasUnknownInt32_AfterPackageFlags As Boolean Implements IPackageSummaryHeaderProfile.HasUnknownInt32_AfterPackageFlags
            Get
                Return _HasUnknownInt32_AfterPackageFlags
            End Get
        End Property

        ' not used by all
        Public ReadOnly Property UnknownByteCount_AfterHeaderSize As Integer Implements IPackageSummaryHeaderProfile.UnknownByteCount_AfterHeaderSize
            Get
                Return _UnknownByteCount_AfterHeaderSize
            End Get
        End Property

        Public Overrides Function ArePropertiesEqual(other As IProfile) As Boolean
            ' The cast and Nothing behave as in the arrays profile comparison: the wrong type
            ' throws at the cast, and Nothing throws at the first member access.
            Dim ps = DirectCast(other, IPackageSummaryHeaderProfile)

            ' Returns at the first mismatch. The profile id, name and IsSupported are not part of
            ' the comparison.
            If Not Me.UnknownByteCount_AfterLicenseeVersion = ps.UnknownByteCount_AfterLicenseeVersion Then
                Return False
            End If

            If Not Me.HasHeaderSize = ps.HasHeaderSize Then
                Return False
            End If

            If Not Me.HasPackageGroup = ps.HasPackageGroup Then
                Return False
            End If

            If Not Me.HasUnknownInt32_AfterPackageFlagsIfPackageFlag = ps.HasUnknownInt32_AfterPackageFlagsIfPackageFlag Then
                Return False
            End If

            If Not Me.HasUnknownInt32_AfterPackageFlags = ps.HasUnknownInt32_AfterPackageFlags Then
                Return False
            End If

            If Not Me.UnknownByteCount_AfterHeaderSize = ps.UnknownByteCount_AfterHeaderSize Then
                Return False
            End If

            ' Reached only when all six header layout properties match.
            Return True
        End Function

    End Class

    ''' <remarks>No nested reader profiles</remarks>
    Public Class PackageSummaryMidwayProfile : Inherits ProfileBase : Implements IPackageSummaryMidwayProfile

        ''' <summary>
        ''' All start False or 0, and only the listed GameIds change them. _UnknownInt32MinVersion
        ''' is stored independently of _HasUnknownInt32.
        ''' </summary>
        Private _IsMidwayEngine As Boolean, _HasUnknownInt32 As Boolean, _UnknownInt32MinVersion As Integer
        Private _HasUnknownGuid As Boolean
        Private _HasUnknownInt32_2 As Boolean

        ''' <summary>Creates a ProfileBase with default field values for the Generic Profile (Dishonored PC).</summary>
        Public Sub New()
            MyBase.New(PackageProfileId.CreateDishonoredPC(), "PackageSummaryMidway")
            ' Only the engine flag is assigned explicitly, and the other fields keep their
            ' defaults.
            _IsMidwayEngine = False
        End Sub

        ''' <summary>Creates a PackageSummaryMidwayProfile from the requested PackageProfileId.</summary>
        Public Sub New(profile As PackageProfileId)
            MyBase.New(profile, "PackageSummaryMidway")

            ' Both flags are reset before the switch, so a profile is a Midway one only through an
            ' explicit branch. Case Else still marks every other game as supported.
            _IsMidwayEngine = False ' default false, specific profiles turn this on
            IsSupported = False ' default false, specific profiles turn this on
            Select Case profile.GameId
                ' A51 sets threshold 256 while _HasUnknownInt32 stays False, so the two values are
                ' not tied together in this class.
                Case GameId.A51_V377_L25
                    ' IsMidwayEngine
                    ' UnknownInt32MinVersion: 256
                    _IsMidwayEngine = True
                    _UnknownInt32MinVersion = 256
                    IsSupported = True
                ' The same engine flag and 256 threshold as A51, but this branch also turns on the
                ' unknown int32.
                Case GameId.Strangle_V375_L25
                    ' game is Strangle but shares Midway PackageFileSummary format

                    ' IsMidwayEngine
                    ' HasUnknownInt32
                    ' UnknownInt32MinVersion: 256
                    _IsMidwayEngine = True
                    _HasUnknownInt32 = True
                    _UnknownInt32MinVersion = 256
                    IsSupported = True
                ' TNA Impact, Wheelman, WWE All Stars and the three older MK titles below set only
                ' the engine flag.
                Case GameId.TNAImpact_V380_L35
                    ' IsMidwayEngine
                    _IsMidwayEngine = True
                    IsSupported = True
                Case GameId.Wheelman_V390_L32
                    ' IsMidwayEngine
                    _IsMidwayEngine = True
                    IsSupported = True
                Case GameId.WWEAllStars_V398_L37
                    ' IsMidwayEngine
                    _IsMidwayEngine = True
                    IsSupported = True
                Case GameId.MK_MortalKombatVsDCUniverse_V402_L30
                    ' IsMidwayEngine
                    _IsMidwayEngine = True
                    IsSupported = True
                Case GameId.MK_MortalKombatKompleteEdition_V472_L46
                    ' IsMidwayEngine
                    _IsMidwayEngine = True
                    IsSupported = True
                Case GameId.MK_Injustice_V573_L49
                    ' IsMidwayEngine
                    _IsMidwayEngine = True
                    IsSupported = True
                ' Threshold 0 repeats the default. MKX is the only branch that sets the unknown
                ' Guid.
                Case GameId.MK_MortalKombatX_V677_L157
                    ' IsMidwayEngine
                    ' HasUnknownInt32
                    ' HasUnknownGuid
                    _IsMidwayEngine = True
                    _HasUnknownInt32 = True
                    _UnknownInt32MinVersion = 0

                    _HasUnknownGuid = True

                    IsSupported = True
                ' Injustice 2 and MK11 share one branch. They set the second unknown int32 instead
                ' of the Guid, and the Guid assignment to False repeats the default.
                Case GameId.Injustice2_V732_L157, GameId.MortalKombat11_v769L157
                    ' IsMidwayEngine
                    ' HasUnknownInt32
                    ' HasUnknownInt32_2
                    _IsMidwayEngine = True
                    _HasUnknownInt32 = True
                    _UnknownInt32MinVersion = 0

                    _HasUnknownGuid = False
                    _HasUnknownInt32_2 = True

                    IsSupported = True
                ' Games that are not listed keep every Midway field off and are supported.
                Case Else
                    ' by default the game is supported as an unreal engine 3 game
                    IsSupported = True
            End Select
        End Sub

        ''' <summary>
        ''' True for each GameId listed in the switch, 11 in all, and False for every other game and
        ''' for the parameterless constructor.
        ''' </summary>
        Public ReadOnly Property IsMidwayEngine As Boolean Implements IPackageSummaryMidwayProfile.IsMidwayEngine
            Get
                Return _IsMidwayEngine
            End Get
        End Property

        ' not used by all
        Public ReadOnly Property HasUnknownInt32 As Boolean Implements IPackageSummaryMidwayProfile.HasUnknownInt32
            Get
                Return _HasUnknownInt32
            End Get
        End Property

        Public ReadOnly Property UnknownInt32MinVersion As Integer Implements IPackageSummaryMidwayProfile.UnknownInt32MinVersion
            Get
                Return _UnknownInt32MinVersion
            End Get
        End Property

        ''' <summary>
        ''' True only for the MKX profile.
        ''' </summary>
        Public ReadOnly Property HasUnknownGuid As Boolean Implements IPackageSummaryMidwayProfile.HasUnknownGuid
            Get
                Return _HasUnknownGuid
            End Get
        End Property

        ''' <summary>
        ''' True only for Injustice 2 and MK11.
        ''' </summary>
        Public ReadOnly Property HasUnknownInt32_2 As Boolean Implements IPackageSummaryMidwayProfile.HasUnknownInt32_2
            Get
                Return _HasUnknownInt32_2
            End Get
        End Property

        Public Overrides Function ArePropertiesEqual(other As IProfile) As Boolean
            ' As in the other two classes, other must implement this class's interface and must
            ' not be Nothing, or an exception is thrown before any comparison.
            Dim ps = DirectCast(other, IPackageSummaryMidwayProfile)

            ' The comparison covers only the five Midway settings and returns False at the first
            ' difference.
            If Not Me.IsMidwayEngine = ps.IsMidwayEngine Then
                Return False
            End If

            If Not Me.HasUnknownInt32 = ps.HasUnknownInt32 Then
                Return False
            End If

            If Not Me.UnknownInt32MinVersion = ps.UnknownInt32MinVersion Then
                Return False
            End If

            If Not Me.HasUnknownGuid = ps.HasUnknownGuid Then
                Return False
            End If

            If Not Me.HasUnknownInt32_2 = ps.HasUnknownInt32_2 Then
                Return False
            End If

            ' Reached only when the engine flag, both unknown int32 settings, the threshold and
            ' the Guid flag all match.
            Return True
        End Function

    End Class

End Namespace
