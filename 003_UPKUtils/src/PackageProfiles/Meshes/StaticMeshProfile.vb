' Derives the static mesh layout flags for one package profile id in three stages. Thresholds on
' the file version set a baseline, a Select Case on the game id patches individual flags and sets
' IsSupported, and a final version check forces every file version of 471 or below to unsupported.
' Because the stages run in that order, a game case can override a version-derived flag, but
' nothing in the Select can re-enable support for an old version. The flags are exposed read-only
' through IStaticMeshProfile and compared pairwise by ArePropertiesEqual.
Namespace PackageProfiles.Meshes
  Public Class StaticMeshProfile
    Inherits ProfileBase
    Implements IStaticMeshProfile

    Public Sub New(profile As PackageProfileId)
      MyBase.New(profile, "StaticMesh")

      ' These three are present regardless of version unless a game case below clears them.
      _HasBoundsAndBodySetup = True
      _HasInternalVersion = True
      _HasKDOPTriangles = True

      ' Each threshold compares against the raw file version, so every game with the same version
      ' gets the same baseline until the Select runs.
      If profile.FileVersion < 315 Then
        _HasExtraBodySetup = True
      End If

      If profile.FileVersion < 593 Then
        _HasNameArrayIfInternalVersionAbove16 = True
      End If

      If profile.FileVersion < 770 Then
        _HasLegacyKDOPNodes = True
      End If

      ' From version 823 an extra LOD is present, and a second split picks its trailing array: an
      ' int array below 829, the FStaticMeshUnk5 array from 829, so exactly one of the two is set
      ' here. For example, 825 gives HasExtraLod and HasExtraLodIntArray, while 860 gives
      ' HasExtraLod, HasExtraLodFStaticMeshUnk5Array and, through the next check,
      ' HasUnknownIntBeforeLods.
      If profile.FileVersion >= 823 Then
        _HasExtraLod = True
        If profile.FileVersion < 829 Then
          _HasExtraLodIntArray = True
        Else
          _HasExtraLodFStaticMeshUnk5Array = True
        End If
      End If

      If profile.FileVersion >= 859 Then
        _HasUnknownIntBeforeLods = True
      End If

      IsSupported = False

      ' Every branch, Case Else included, assigns IsSupported, so the value is decided here unless
      ' the version check at the end overrides it.
      Select Case profile.GameId
        Case GameId.MOHA_V421_L11
          IsSupported = False
        Case GameId.MOH2010_V581_L58
          IsSupported = False
        ' Forces the name array on whatever the file version is, so it also holds at versions of
        ' 593 or above, where the baseline leaves it off.
        Case GameId.Borderlands_V584_L57, GameId.Borderlands_V584_L58, GameId.Borderlands_V595_L58, GameId.BorderlandsGOTY_V594_L58_OverrideV584
          _HasNameArrayIfInternalVersionAbove16 = True
          IsSupported = True
        ' Drops the unknown int that versions from 859 would otherwise add.
        Case GameId.Borderlands2_V832_L46, GameId.Borderlands2VR_V895_L46_OverrideV832
          _HasUnknownIntBeforeLods = False
          IsSupported = True
        Case GameId.Frontlines_V433_L52
          IsSupported = False
        Case GameId.Frontlines_V576_L100
          IsSupported = False
        Case GameId.Enslaved_V673_L2
          IsSupported = False
        Case GameId.FableAnniversary_V860_L26985
          IsSupported = False
        Case GameId.RememberMe_V832_L21, GameId.RememberMe_V893_L21
          IsSupported = False
        Case GameId.GRAV_V869_L5
          IsSupported = False
        Case GameId.KillingFloor2_V871_L1117
          IsSupported = False
        Case GameId.Contrast_V819L0
          IsSupported = False
        ' Keeps legacy kDOP nodes even at file versions of 770 or above, where the baseline turns
        ' them off.
        Case GameId.Dishonored_V801_L30, GameId.DishonoredPS4_V804_L42
          _HasLegacyKDOPNodes = True
          IsSupported = True
        Case GameId.Fury_V407_L26, GameId.Fury_V407_L36
          IsSupported = False
        Case GameId.DarkVoid_V576_L61, GameId.DarkVoid_V576_L66
          IsSupported = False
        Case GameId.Tera_V610_L13_14
          IsSupported = False
        ' These three cases set identical flags. Bounds with body setup, the extra body setup, the
        ' internal version, the extra LOD and the unknown int before the LODs are all cleared,
        ' while legacy kDOP nodes are forced on. HasExtraLodIntArray and
        ' HasExtraLodFStaticMeshUnk5Array keep whatever the version set.
        Case GameId.Transformers_V511_L144, GameId.Transformers_V511_L145
          _HasBoundsAndBodySetup = False
          _HasExtraBodySetup = False
          _HasLegacyKDOPNodes = True
          _HasInternalVersion = False
          _HasExtraLod = False
          _HasUnknownIntBeforeLods = False
          IsSupported = True
        Case GameId.Transformers_V537_L174
          _HasBoundsAndBodySetup = False
          _HasExtraBodySetup = False
          _HasLegacyKDOPNodes = True
          _HasInternalVersion = False
          _HasExtraLod = False
          _HasUnknownIntBeforeLods = False
          IsSupported = True
        Case GameId.Transformers_V846_L181_OverrideV566
          _HasBoundsAndBodySetup = False
          _HasExtraBodySetup = False
          _HasLegacyKDOPNodes = True
          _HasInternalVersion = False
          _HasExtraLod = False
          _HasUnknownIntBeforeLods = False
          IsSupported = True
        ' Sets the alternate kDOP node flag and drops bounds with body setup and the extra body
        ' setup; legacy kDOP nodes, triangles and the LOD flags keep their version-derived values.
        Case GameId.MK_MortalKombatX_V677_L157
          _HaskDOPNodesMK = True
          _HasBoundsAndBodySetup = False
          _HasExtraBodySetup = False
          _HaskDOPNodesMK = True
          IsSupported = True
        Case GameId.Injustice2_V732_L157, GameId.MortalKombat11_v769L157
          IsSupported = False
        Case GameId.TomClancyEndWar_V329_L0
          IsSupported = False
        Case GameId.Singularity_V584_L126
          IsSupported = False
        Case GameId.Bulletstorm_V742_L29
          IsSupported = False
        Case GameId.GoWU_V835_L56
          IsSupported = False
        Case GameId.MassEffect3_V684_L185, GameId.MassEffect3_V684_L194
          IsSupported = False
        Case GameId.MassEffect1_V684_L153, GameId.MassEffectLE1_V684_L171, GameId.MassEffectLE2_V684_L168, GameId.MassEffectLE3_V685_L205
          IsSupported = False
        Case GameId.MassEffect_V491_L1008
          IsSupported = False
        ' Replaces both legacy kDOP nodes and kDOP triangles with the alternate node flag,
        ' whatever the version.
        Case GameId.Bioshock3_V727_L75, GameId.Bioshock3_V727_L78
          _HaskDOPNodesBioshock = True
          _HasLegacyKDOPNodes = False
          _HasKDOPTriangles = False
          IsSupported = True
        Case GameId.Thief4_V721_L148
          IsSupported = False
        Case GameId.DCUniverse_V648_6405
          IsSupported = False
        Case GameId.DestroyAllHumans_V455_L90
          IsSupported = False
        Case GameId.ShadowsDamned_V706_L28
          IsSupported = False
        Case GameId.XCom2_V845_L101_108, GameId.XCom2WarOfTheChosen_V845_L120
          IsSupported = False
        ' Supported on every platform except the one compared against.
        Case GameId.XCom2_V846_L108
          IsSupported = Profile.Platform <> UPK.Utils.GameProfiles.Platforms.Switch
        Case GameId.FiftyCent_V538_L73
          IsSupported = False
        Case GameId.Outlast2_V882_L66, GameId.Outlast2_V882_L200
          IsSupported = False
        Case GameId.DestroyAllHumans_V539_L90
          IsSupported = Profile.Platform <> UPK.Utils.GameProfiles.Platforms.PS3
        Case GameId.LollipopChainsaw_V813_L8
          IsSupported = Profile.Platform <> UPK.Utils.GameProfiles.Platforms.PS3
        Case Else
          IsSupported = True
      End Select

      ' This check runs after the Select, so any file version up to 471 ends unsupported even when
      ' its game case set IsSupported to True, and the unsupported message is given the range 0 to
      ' 471. For example, a version 421 id that reaches Case Else is first set to supported and
      ' then reset here.
      If profile.FileVersion <= 471 Then
        IsSupported = False
        SetUnsupportedProfileMessageVersionRange(0, 471)
      End If
    End Sub
    ''' <summary>
    ''' Each getter returns the field of the same name, as set by the constructor.
    ''' </summary>
    Public ReadOnly Property HasBoundsAndBodySetup As Boolean Implements IStaticMeshProfile.HasBoundsAndBodySetup
      Get
        Return _HasBoundsAndBodySetup
      End Get
    End Property
    Public ReadOnly Property HasLegacyKDOPNodes As Boolean Implements IStaticMeshProfile.HasLegacyKDOPNodes
      Get
        Return _HasLegacyKDOPNodes
      End Get
    End Property
    Public ReadOnly Property HasExtraBodySetup As Boolean Implements IStaticMeshProfile.HasExtraBodySetup
      Get
        Return _HasExtraBodySetup
      End Get
    End Property
    Public ReadOnly Property HasNameArrayIfInternalVersionAbove16 As Boolean Implements IStaticMeshProfile.HasNameArrayIfInternalVersionAbove16
      Get
        Return _HasNameArrayIfInternalVersionAbove16
      End Get
    End Property
    Public ReadOnly Property HasExtraLod As Boolean Implements IStaticMeshProfile.HasExtraLod
      Get
        Return _HasExtraLod
      End Get
    End Property
    Public ReadOnly Property HasUnknownIntBeforeLods As Boolean Implements IStaticMeshProfile.HasUnknownIntBeforeLods
      Get
        Return _HasUnknownIntBeforeLods
      End Get
    End Property
    Public ReadOnly Property HasExtraLodIntArray As Boolean Implements IStaticMeshProfile.HasExtraLodIntArray
      Get
        Return _HasExtraLodIntArray
      End Get
    End Property
    Public ReadOnly Property HasExtraLodFStaticMeshUnk5Array As Boolean Implements IStaticMeshProfile.HasExtraLodFStaticMeshUnk5Array
      Get
        Return _HasExtraLodFStaticMeshUnk5Array
      End Get
    End Property
    Public ReadOnly Property HasInternalVersion As Boolean Implements IStaticMeshProfile.HasInternalVersion
      Get
        Return _HasInternalVersion
      End Get
    End Property
    Public ReadOnly Property HaskDOPNodesMK As Boolean Implements IStaticMeshProfile.HaskDOPNodesMK
      Get
        Return _HaskDOPNodesMK
      End Get
    End Property
    Public ReadOnly Property HaskDOPNodesBioshock As Boolean Implements IStaticMeshProfile.HaskDOPNodesBioshock
      Get
        Return _HaskDOPNodesBioshock
      End Get
    End Property
    Public ReadOnly Property HasKDOPTriangles As Boolean Implements IStaticMeshProfile.HasKDOPTriangles
      Get
        Return _HasKDOPTriangles
      End Get
    End Property
    ''' <summary>
    ''' Uses CType, so a profile that does not implement IStaticMeshProfile raises
    ''' InvalidCastException rather than comparing unequal. All twelve flags are compared, and the
    ''' first difference returns False. A new flag must be added here too, or profiles that differ
    ''' only in that flag compare equal.
    ''' </summary>
    Public Overrides Function ArePropertiesEqual(other As IProfile) As Boolean
      Dim typedOther = CType(other, IStaticMeshProfile)
      If Not typedOther.HasLegacyKDOPNodes = HasLegacyKDOPNodes Then Return False
      If Not typedOther.HasExtraBodySetup = HasExtraBodySetup Then Return False
      If Not typedOther.HasNameArrayIfInternalVersionAbove16 = HasNameArrayIfInternalVersionAbove16 Then Return False
      If Not typedOther.HasExtraLod = HasExtraLod Then Return False
      If Not typedOther.HasUnknownIntBeforeLods = HasUnknownIntBeforeLods Then Return False
      If Not typedOther.HasExtraLodIntArray = HasExtraLodIntArray Then Return False
      If Not typedOther.HasExtraLodFStaticMeshUnk5Array = HasExtraLodFStaticMeshUnk5Array Then Return False
      If Not typedOther.HasBoundsAndBodySetup = HasBoundsAndBodySetup Then Return False
      If Not typedOther.HasInternalVersion = HasInternalVersion Then Return False
      If Not typedOther.HaskDOPNodesMK = HaskDOPNodesMK Then Return False
      If Not typedOther.HaskDOPNodesBioshock = HaskDOPNodesBioshock Then Return False
      If Not typedOther.HasKDOPTriangles = HasKDOPTriangles Then Return False
      Return True
    End Function

    ''' <summary>
    ''' Flags that neither the baseline nor a case sets stay False, the Boolean default.
    ''' </summary>
    Private _HasBoundsAndBodySetup As Boolean
    Private _HasLegacyKDOPNodes As Boolean
    Private _HasExtraBodySetup As Boolean
    Private _HasNameArrayIfInternalVersionAbove16 As Boolean
    Private _HasExtraLod As Boolean
    Private _HasUnknownIntBeforeLods As Boolean
    Private _HasExtraLodIntArray As Boolean
    Private _HasExtraLodFStaticMeshUnk5Array As Boolean
    Private _HasInternalVersion As Boolean
    Private _HaskDOPNodesMK As Boolean
    Private _HaskDOPNodesBioshock As Boolean
    Private _HasKDOPTriangles As Boolean

  End Class
End Namespace
