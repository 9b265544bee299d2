' Builds a fixed set of layout switches for a package summary: Boolean Has* flags,
' UnknownByteCount_* byte counts, and three sub-profiles (Header, Midway, Arrays) created from the
' same PackageProfileId. The versioned constructor first turns flags on by package file version
' thresholds. A Select on GameId then overrides single values and decides IsSupported. Callers
' read the results only through the IPackageSummaryProfile getters, and no member of this class
' changes the fields after construction. ArePropertiesEqual, reached through ProfileBase.AreEqual,
' compares the sub-profiles and then every flag and count field, one at a time.
Namespace PackageProfiles
Public Class PackageSummaryProfile
    Inherits ProfileBase
    Implements IPackageSummaryProfile

#Region "Private Fields"

    ''' <summary>
    ''' Both constructors assign all three sub-profiles, so the getters never return Nothing.
    ''' ArePropertiesEqual compares them first, using their own AreEqual.
    ''' </summary>
    Private _Header As IPackageSummaryHeaderProfile
    Private _Midway As IPackageSummaryMidwayProfile
    Private _Arrays As IPackageSummaryArraysProfile

    ''' <summary>
    ''' Flags that no rule below sets keep their default of False, and counts keep 0. A profile
    ''' reports exactly these defaults for any part its version and game do not switch on.
    ''' </summary>
    Private _HasDependsOffset As Boolean
    Private _HasSerializedOffset As Boolean
    Private _HasSerializedOffset64 As Boolean
    ''' <summary>
    ''' Versions 623 and later set this to 8 bytes (two 4-byte values). The cases that remove the
    ''' serialized offset set it back to 0, and one case keeps the offset but with 0 bytes after it.
    ''' </summary>
    Private _UnknownByteCount_AfterSerializedOffset As Integer

    Private _HasGuid As Boolean
    Private _HasGenerationsGuid As Boolean
    Private _HasGenerations As Boolean
    Private _HasEngineVersion As Boolean
    ''' <summary>
    ''' Both constructors build counts from the size constants: _int32Size * 1 gives 4 and
    ''' _int16Size * 3 gives 6. A value of 0 means nothing extra.
    ''' </summary>
    Private _UnknownByteCount_AfterGenerations As Integer
    Private _HasCookerVersion As Boolean
    Private _UnknownByteCount_AfterCookerVersion As Integer
    Private _HasFStringDictionary_AfterCookerVersion As Boolean
    Private _UnknownByteCount_AfterFStringDictionary As Integer
    Private _HasCompressionFlagsAndChunks As Boolean
    Private _UnknownByteCount_AfterCompressionChunkDefinitions As Integer

    ''' <summary>
    ''' No version threshold touches the last three flags; only the GameId case that also sets
    ''' _HasSerializedOffset64 sets them. The flag for the int before the GUID comes from the 584
    ''' threshold, and several cases override it.
    ''' </summary>
    Private _HasUnknownInt32_BeforeGuid As Boolean
    Private _HasPackageName As Boolean
    Private _HasPSFTable As Boolean
    Private _HasBulkDataTable As Boolean

#End Region

#Region "Static Fields"
    ''' <summary>
    ''' Byte widths of primitive values, used to write the UnknownByteCount_* values as multiples,
    ''' for example _int32Size * 4 = 16.
    ''' </summary>
    Private Shared _int16Size As Integer = 2
    Private Shared _int32Size As Integer = 4
    Private Shared _int64Size As Integer = 8
    Private Shared _floatSize As Integer = 4
#End Region

#Region "Constructoors"
    ''' <summary>
    ''' Ignores version and game and sets the same flags that the versioned constructor reaches at
    ''' file version 623 or later, with no GameId overrides applied. IsSupported is not assigned
    ''' here, so it keeps its default of False, and AreEqual compares it as False.
    ''' </summary>
    Public Sub New()
        MyBase.New(PackageProfileId.CreateDishonoredPC(), "PackageSummary")

        ' These sub-profiles use their own parameterless constructors rather than a profile id.
        _Header = New PackageSummaryHeaderProfile()
        _Midway = New PackageSummaryMidwayProfile()
        _Arrays = New PackageSummaryArraysProfile()

        _HasGenerations = True
        _HasGuid = True
        _HasEngineVersion = True
        _HasCookerVersion = True
        _HasCompressionFlagsAndChunks = True
        _HasDependsOffset = True
        _HasUnknownInt32_BeforeGuid = True
        _HasSerializedOffset = True

        _UnknownByteCount_AfterSerializedOffset = _int32Size * 2
    End Sub

    ''' <summary>
    ''' The profile must not be Nothing, because the base constructor throws ArgumentNullException
    ''' before any field here is set.
    ''' </summary>
    Public Sub New(profile As PackageProfileId)
        MyBase.New(profile, "PackageSummary")

        _Header = New PackageSummaryHeaderProfile(profile)
        _Midway = New PackageSummaryMidwayProfile(profile)
        _Arrays = New PackageSummaryArraysProfile(profile)

        ' Generations and GUID are on for every file version, and only the GameId cases below can
        ' clear them.
        _HasGenerations = True
        _HasGuid = True
        ' The thresholds add up. For example, FileVersion 600 passes 245, 277, 334, 415 and 584
        ' but not 623. It therefore gets engine version, cooker version, compression flags and
        ' chunks, depends offset and the int before the GUID, but no serialized offset and 0 bytes
        ' after it.
        If profile.FileVersion >= 245 Then
            _HasEngineVersion = True
        End If

        If profile.FileVersion >= 277 Then
            _HasCookerVersion = True
        End If

        If profile.FileVersion >= 334 Then
            _HasCompressionFlagsAndChunks = True
        End If

        If profile.FileVersion >= 415 Then
            _HasDependsOffset = True
        End If

        If profile.FileVersion >= 584 Then
            _HasUnknownInt32_BeforeGuid = True
        End If

        If profile.FileVersion >= 623 Then
            _HasSerializedOffset = True
            _UnknownByteCount_AfterSerializedOffset = _int32Size * 2
        End If

        ' Cleared before the Select so that each case has to opt in. Case Else makes any game id
        ' not listed supported.
        Me.IsSupported = False

        ' Each case overrides only the fields it names, and every other field keeps its
        ' version-derived value. Changing a threshold above therefore also changes the games
        ' listed here, unless their case sets that field itself.
        Select Case profile.GameId
            ' For these two ids, 4 bytes follow the generations position in place of the
            ' generations. The depends offset, serialized offset, the int before the GUID and the
            ' cooker version are all off.
            Case GameId.MK_MortalKombatX_V677_L157, GameId.Injustice2_V732_L157
                _HasDependsOffset = False

                _HasSerializedOffset = False
                _UnknownByteCount_AfterSerializedOffset = 0

                _HasUnknownInt32_BeforeGuid = False

                _HasGuid = True
                _HasGenerations = False

                _UnknownByteCount_AfterGenerations = _int32Size * 1

                _HasEngineVersion = True
                _HasCookerVersion = False
                _HasCompressionFlagsAndChunks = True

                Me.IsSupported = True
            ' This is the only case that sets _HasSerializedOffset64 together with the PSF table,
            ' package name and bulk data table flags. The serialized offset stays present with 0
            ' bytes after it, and 24 bytes follow the compression chunk definitions.
            Case GameId.MortalKombat11_v769L157

                _HasDependsOffset = False

                _HasSerializedOffset = True
                _HasSerializedOffset64 = True
                _UnknownByteCount_AfterSerializedOffset = 0

                _HasUnknownInt32_BeforeGuid = False

                _HasGuid = True
                _HasGenerations = False
                _UnknownByteCount_AfterGenerations = 0

                _HasEngineVersion = False
                _HasCookerVersion = False
                _HasCompressionFlagsAndChunks = True
                _UnknownByteCount_AfterCompressionChunkDefinitions = 24

                _HasPSFTable = True
                _HasPackageName = True
                _HasBulkDataTable = True


                Me.IsSupported = True

            ' This case and the next touch only the offsets, the int before the GUID, the GUID and
            ' generations. Engine version, cooker version and compression flags keep whatever the
            ' thresholds gave.
            Case GameId.MK_MortalKombatKompleteEdition_V472_L46

                _HasDependsOffset = False

                _HasSerializedOffset = False
                _UnknownByteCount_AfterSerializedOffset = 0

                _HasUnknownInt32_BeforeGuid = False

                _HasGuid = True
                _HasGenerations = False

                Me.IsSupported = True

            Case GameId.MK_Injustice_V573_L49

                _HasDependsOffset = False

                _HasSerializedOffset = False
                _UnknownByteCount_AfterSerializedOffset = 0

                _HasUnknownInt32_BeforeGuid = False

                _HasGuid = True
                _HasGenerations = False

                Me.IsSupported = True

            ' Removes the serialized offset but forces the int before the GUID on, whatever the
            ' file version.
            Case GameId.Bioshock3_V727_L75, GameId.Bioshock3_V727_L78
                _HasSerializedOffset = False
                _UnknownByteCount_AfterSerializedOffset = 0

                _HasUnknownInt32_BeforeGuid = True

                Me.IsSupported = True

            ' Forces the int before the GUID off, overriding whatever the 584 threshold set.
            ' Everything else stays version-derived.
            Case GameId.GoWU_V835_L56
                _HasUnknownInt32_BeforeGuid = False

                Me.IsSupported = True

            Case GameId.Transformers_V537_L174
                _HasUnknownInt32_BeforeGuid = True

                Me.IsSupported = True

            ' Forces the int before the GUID on and removes the serialized offset along with its
            ' trailing bytes.
            Case GameId.Transformers_V846_L181_OverrideV566
                _HasUnknownInt32_BeforeGuid = True

                _HasSerializedOffset = False
                _UnknownByteCount_AfterSerializedOffset = 0

                Me.IsSupported = True

            ' This is the only place that sets _HasGenerationsGuid.
            Case GameId.APB_V547_L31, GameId.APB_V547_L32
                _HasGenerationsGuid = True

                Me.IsSupported = True

            ' Six bytes (three 2-byte values) follow the generations, and the engine version flag
            ' is cleared even if the 245 threshold set it.
            Case GameId.AliensCM_V787_L47
                _UnknownByteCount_AfterGenerations = _int16Size * 3

                _HasEngineVersion = False

                Me.IsSupported = True

            ' The cases that switch on the string dictionary after the cooker version also set 8
            ' bytes before it and 16 bytes after it.
            Case GameId.MassEffect_V391_L92
                _UnknownByteCount_AfterCookerVersion = _int32Size * 2

                _HasFStringDictionary_AfterCookerVersion = True

                _UnknownByteCount_AfterFStringDictionary = _int32Size * 4

                Me.IsSupported = True
            Case GameId.MassEffect_V491_L1008
                _UnknownByteCount_AfterCookerVersion = _int32Size * 2

                _HasFStringDictionary_AfterCookerVersion = True

                _UnknownByteCount_AfterFStringDictionary = _int32Size * 4

                Me.IsSupported = True

            Case GameId.MassEffect2_V512_L130
                _UnknownByteCount_AfterCookerVersion = _int32Size * 2
                _UnknownByteCount_AfterFStringDictionary = _int32Size * 4
                Me.IsSupported = True

            ' The remaining supported cases only set 8 bytes at the position after the string
            ' dictionary. Everything else they keep from the version rules.
            Case GameId.MassEffect3_V684_L185
                _UnknownByteCount_AfterFStringDictionary = _int32Size * 2
                Me.IsSupported = True
            Case GameId.MassEffect3_V684_L194
                _UnknownByteCount_AfterFStringDictionary = _int32Size * 2
                Me.IsSupported = True

            Case GameId.MassEffectLE2_V684_L168
                _UnknownByteCount_AfterFStringDictionary = _int32Size * 2
                Me.IsSupported = True

            Case GameId.MassEffect1_V684_L153, GameId.MassEffectLE1_V684_L171
                _UnknownByteCount_AfterFStringDictionary = _int32Size * 2
                Me.IsSupported = True
            Case GameId.MassEffectLE3_V685_L205
                _UnknownByteCount_AfterFStringDictionary = _int32Size * 2
                Me.IsSupported = True

            ' Unsupported, with no new message, so UnsupportedProfileMessage keeps the base
            ' constructor's text that names the PackageSummary parser.
            Case GameId.Wheelman_V390_L32

                IsSupported = False
            ' Unsupported, and SetGameNotSupportedMessage replaces the base text with the generic
            ' message that omits the parser name.
            Case GameId.TomClancyEndWar_V329_L0, GameId.RocketLeague_V868_L32, GameId.LeisureSuitLarry_V531_L0
                IsSupported = False
                SetGameNotSupportedMessage()

            Case Else
                Me.IsSupported = True

        End Select

    End Sub
#End Region

#Region "Properties"
    ''' <summary>
    ''' This and the following getters only return fields fixed by the constructor.
    ''' </summary>
    Public ReadOnly Property Header As IPackageSummaryHeaderProfile Implements IPackageSummaryProfile.Header
        Get
            Return Me._Header
        End Get
    End Property

    Public ReadOnly Property Midway As IPackageSummaryMidwayProfile Implements IPackageSummaryProfile.Midway
        Get
            Return Me._Midway
        End Get
    End Property

    Public ReadOnly Property Arrays As IPackageSummaryArraysProfile Implements IPackageSummaryProfile.Arrays
        Get
            Return Me._Arrays
        End Get
    End Property

    Public ReadOnly Property HasDependsOffset As Boolean Implements IPackageSummaryProfile.HasDependsOffset
        Get
            Return _HasDependsOffset
        End Get
    End Property

    Public ReadOnly Property HasSerializedOffset As Boolean Implements IPackageSummaryProfile.HasSerializedOffset
        Get
            Return _HasSerializedOffset
        End Get
    End Property

    Public ReadOnly Property HasSerializedOffset64 As Boolean Implements IPackageSummaryProfile.HasSerializedOffset64
        Get
            Return _HasSerializedOffset64
        End Get
    End Property

    Public ReadOnly Property UnknownByteCount_AfterSerializedOffset As Integer Implements IPackageSummaryProfile.UnknownByteCount_AfterSerializedOffset
        Get
            Return _UnknownByteCount_AfterSerializedOffset
        End Get
    End Property

    Public ReadOnly Property HasGuid As Boolean Implements IPackageSummaryProfile.HasGuid
        Get
            Return _HasGuid
        End Get
    End Property

    Public ReadOnly Property HasGenerationsGuid As Boolean Implements IPackageSummaryProfile.HasGenerationsGuid
        Get
            Return _HasGenerationsGuid
        End Get
    End Property

    Public ReadOnly Property HasGenerations As Boolean Implements IPackageSummaryProfile.HasGenerations
        Get
            Return _HasGenerations
        End Get
    End Property

    Public ReadOnly Property HasEngineVersion As Boolean Implements IPackageSummaryProfile.HasEngineVersion
        Get
            Return _HasEngineVersion
        End Get
    End Property

    Public ReadOnly Property UnknownByteCount_AfterGenerations As Integer Implements IPackageSummaryProfile.UnknownByteCount_AfterGenerations
        Get
            Return _UnknownByteCount_AfterGenerations
        End Get
    End Property

    Public ReadOnly Property HasCookerVersion As Boolean Implements IPackageSummaryProfile.HasCookerVersion
        Get
            Return _HasCookerVersion
        End Get
    End Property

    Public ReadOnly Property UnknownByteCount_AfterCookerVersion As Integer Implements IPackageSummaryProfile.UnknownByteCount_AfterCookerVersion
        Get
            Return _UnknownByteCount_AfterCookerVersion
        End Get
    End Property

    Public ReadOnly Property HasFStringDictionary_AfterCookerVersion As Boolean Implements IPackageSummaryProfile.HasFStringDictionary_AfterCookerVersion
        Get
            Return _HasFStringDictionary_AfterCookerVersion
        End Get
    End Property

    Public ReadOnly Property UnknownByteCount_AfterFStringDictionary As Integer Implements IPackageSummaryProfile.UnknownByteCount_AfterFStringDictionary
        Get
            Return _UnknownByteCount_AfterFStringDictionary
        End Get
    End Property

    Public ReadOnly Property HasCompressionFlagsAndChunks As Boolean Implements IPackageSummaryProfile.HasCompressionFlagsAndChunks
        Get
            Return _HasCompressionFlagsAndChunks
        End Get
    End Property

    Public ReadOnly Property UnknownByteCount_AfterCompressionChunkDefinitions As Integer Implements IPackageSummaryProfile.UnknownByteCount_AfterCompressionChunkDefinitions
        Get
            Return _UnknownByteCount_AfterCompressionChunkDefinitions
        End Get
    End Property

    Public ReadOnly Property HasUnknownInt32_BeforeGuid As Boolean Implements IPackageSummaryProfile.HasUnknownInt32_BeforeGuid
        Get
            Return _HasUnknownInt32_BeforeGuid
        End Get
    End Property

    Public ReadOnly Property HasPackageName As Boolean Implements IPackageSummaryProfile.HasPackageName
        Get
            Return _HasPackageName
        End Get
    End Property

    Public ReadOnly Property HasPSFTable As Boolean Implements IPackageSummaryProfile.HasPSFTable
        Get
            Return _HasPSFTable
        End Get
    End Property

    Public ReadOnly Property HasBulkDataTable As Boolean Implements IPackageSummaryProfile.HasBulkDataTable
        Get
            Return _HasBulkDataTable
        End Get
    End Property
#End Region

#Region "Base Methods"

    ''' <summary>
    ''' ProfileBase.AreEqual calls this after its checks for Nothing, type and IsSupported, so the
    ''' DirectCast succeeds on that path. Called directly with another profile type, the DirectCast
    ''' throws InvalidCastException.
    ''' </summary>
    Public Overrides Function ArePropertiesEqual(other As IProfile) As Boolean
        Dim otherItem As IPackageSummaryProfile = DirectCast(other, IPackageSummaryProfile)

        ' Each sub-profile is compared with its own AreEqual, which also checks its type and
        ' IsSupported. The first difference found returns False.
        If Not Me.Header.AreEqual(otherItem.Header) Then
            Return False
        ElseIf Not Me.Midway.AreEqual(otherItem.Midway) Then
            Return False
        ElseIf Not Me.Arrays.AreEqual(otherItem.Arrays) Then
            Return False
        ElseIf Me.HasDependsOffset <> otherItem.HasDependsOffset Then
            Return False
        ElseIf Me.HasSerializedOffset <> otherItem.HasSerializedOffset Then
            Return False
        ElseIf Me.HasSerializedOffset64 <> otherItem.HasSerializedOffset64 Then
            Return False
        ElseIf Me.UnknownByteCount_AfterSerializedOffset <> otherItem.UnknownByteCount_AfterSerializedOffset Then
            Return False
        ElseIf Me.HasGuid <> otherItem.HasGuid Then
            Return False
        ElseIf Me.HasGenerationsGuid <> otherItem.HasGenerationsGuid Then
            Return False
        ElseIf Me.HasGenerations <> otherItem.HasGenerations Then
            Return False
        ElseIf Me.HasEngineVersion <> otherItem.HasEngineVersion Then
            Return False
        ElseIf Me.UnknownByteCount_AfterGenerations <> otherItem.UnknownByteCount_AfterGenerations Then
            Return False
        ElseIf Me.HasCookerVersion <> otherItem.HasCookerVersion Then
            Return False
        ElseIf Me.UnknownByteCount_AfterCookerVersion <> otherItem.UnknownByteCount_AfterCookerVersion Then
            Return False
        ElseIf Me.HasFStringDictionary_AfterCookerVersion <> otherItem.HasFStringDictionary_AfterCookerVersion Then
            Return False
        ElseIf Me.UnknownByteCount_AfterFStringDictionary <> otherItem.UnknownByteCount_AfterFStringDictionary Then
            Return False
        ElseIf Me.HasCompressionFlagsAndChunks <> otherItem.HasCompressionFlagsAndChunks Then
            Return False
        ElseIf Me.UnknownByteCount_AfterCompressionChunkDefinitions <> otherItem.UnknownByteCount_AfterCompressionChunkDefinitions Then
            Return False
        ElseIf Me.HasUnknownInt32_BeforeGuid <> otherItem.HasUnknownInt32_BeforeGuid Then
            Return False
        ElseIf Me.HasPackageName <> otherItem.HasPackageName Then
            Return False
        ElseIf Me.HasBulkDataTable <> otherItem.HasBulkDataTable Then
            Return False
        ElseIf Me.HasPSFTable <> otherItem.HasPSFTable Then
            Return False
        Else
            Return True
        End If

    End Function

#End Region

End Class
End Namespace
