' Builds, for one package profile id, the Boolean layout flags that say which optional parts a
' skeletal mesh record carries, and whether that game's skeletal meshes can be read at all. The
' constructor first turns on a common default set. A Select Case on the game id then adds, removes
' or clears flags and sets IsSupported, and unlisted ids are supported with the defaults.
' Read-only properties expose the flags through ISkeletalMeshProfile, and ArePropertiesEqual
' compares them flag by flag against another profile.
Imports UPK.Utils.PackageProfiles.Meshes

Namespace PackageProfiles.Meshes
  Public Class SkeletalMeshProfile
    Inherits ProfileBase
    Implements ISkeletalMeshProfile

    Public Sub New(profile As PackageProfileId)
      ' Base construction runs first, so the IsSupported assignments and the flags set below
      ' override any value the base leaves in place.
      MyBase.New(profile, "SkeletalMesh")

      IsSupported = False

      ' Default layout for ids that no case below changes: the name array after the LODs, bounds,
      ' materials, mesh origin, rotation origin, reference skeleton and skeletal depth are
      ' present. Every other flag keeps the Boolean default of False until a case turns it on.
      _HasNameArrayAfterLods = True
      _HasBounds = True
      _HasMaterials = True
      _HasMeshOrigin = True
      _HasRotOrigin = True
      _HasRefSkeleton = True
      _HasSkeletalDepth = True


      ' Every branch, Case Else included, assigns IsSupported, so the final support value always
      ' comes from this Select. A branch that only sets IsSupported = False keeps the default
      ' flags but marks the id unreadable. If an id were listed twice, only the first matching
      ' case would run.
      Select Case profile.GameId
        Case GameId.MassEffect3_V684_L194
          IsSupported = False

        Case GameId.TomClancyR6Vegas2_V241_L71
          IsSupported = False
        Case GameId.Frontlines_V433_L52
          IsSupported = False
        Case GameId.MOH2010_V581_L58
          IsSupported = False
        Case GameId.RememberMe_V832_L21, GameId.RememberMe_V893_L21
          IsSupported = False
        Case GameId.Murdered_V860_L93
          IsSupported = False
        ' These are the only ids that read an extra name after the LODs, in addition to the
        ' default name array.
        Case GameId.Bioshock3_V727_L75, GameId.Bioshock3_V727_L78
          _HasExtraNameAfterLods = True
          IsSupported = True
        ' Adds the bone name, offset, radius and edge skeleton flags on top of the defaults.
        Case GameId.Dishonored_V801_L30, GameId.DishonoredPS4_V804_L42
          _HasBoneName = True
          _HasOffset = True
          _HasRadius = True
          _HasEdgeSkeleton = True
          IsSupported = True
        ' This is the only id with the extra Int32 before the properties, and it is still marked
        ' unsupported.
        Case GameId.Frontlines_V576_L100
          _HasUnknownInt32BeforeProperties = True
          IsSupported = False
        Case GameId.MirrorsEdge_V536_L43
          _HasUnknowIntBeforeBoneName = True
          IsSupported = True
        Case GameId.Fury_V407_L26, GameId.Fury_V407_L36
          IsSupported = False
        ' Adds both conservative bounds and bone bounds for this whole group; the next case sets
        ' exactly the same flags for its single id.
        Case GameId.Batman_V576_L21, GameId.Batman2ArkhamCity_V805_L101, GameId.Batman2ArkhamCity_V805_L102, GameId.Batman3_V806_L103, GameId.Batman3ArkhamOriginsPS3_V806_L137, GameId.Batman3ArkhamOriginsXbox12_2012Alpha_V806_L124, GameId.Batman3ArkhamOriginsXbox02_2013Alpha_V806_L125, GameId.Batman3ArkhamOriginsXbox03_2013Alpha_V806_L127, GameId.Batman3ArkhamOriginsXbox04_2013Alpha_V806_L135, GameId.Batman3_V806_L138, GameId.Batman3ArkhamOriginsOnlinePS3_V807_L103, GameId.Batman3_V807_L137, GameId.Batman3ArkhamOrigins_V807_L138, GameId.Batman3Gangland_V806_L102, GameId.Batman3ArkhamOriginsOnline_V807_L104
          _HasConservativeBounds = True
          _HasBoneBounds = True
          IsSupported = True
        Case GameId.Batman4ArkhamKnight_V863_L32995
          _HasConservativeBounds = True
          _HasBoneBounds = True
          IsSupported = True
        Case GameId.FiftyCent_V538_L73
          IsSupported = False
        Case GameId.DarkVoid_V576_L61, GameId.DarkVoid_V576_L66
          IsSupported = False
        Case GameId.AlphaProtocol_V539_L91
          _HasSectionDepthBias = True
          IsSupported = True
        ' Swaps the default reference skeleton, mesh origin and rotation origin for the _MK
        ' reference skeleton and adds material bones. Support is True on every platform except the
        ' one compared against, so the same id yields a supported or unsupported profile depending
        ' on platform.
        Case GameId.MK_MortalKombatKompleteEdition_V472_L46, GameId.MK_Injustice_V573_L49
          _HasMeshOrigin = False
          _HasRotOrigin = False
          _HasEdgeSkeleton = False
          _HasRefSkeleton = False
          _HasReferenceSkeleton_MK = True
          _HasMaterialBones = True
          IsSupported = Profile.Platform <> UPK.Utils.GameProfiles.Platforms.PS3
        ' Adds material bones without the skeleton swap; the platform test works as in the case
        ' above.
        Case GameId.TNAImpact_V380_L35, GameId.WWEAllStars_V398_L37
          _HasMaterialBones = True
          IsSupported = Profile.Platform <> UPK.Utils.GameProfiles.Platforms.PS3
        Case GameId.A51_V377_L25
          _HasMaterialBones = True
          IsSupported = True
        Case GameId.Strangle_V375_L25
          IsSupported = False
        ' Clears every default flag. Since no default sets the remaining flags, all twenty end up
        ' False and the ids stay unsupported. For example, HasBounds returns False here, while
        ' every unlisted id returns True.
        Case GameId.MK_MortalKombatX_V677_L157, GameId.Injustice2_V732_L157, GameId.MortalKombat11_v769L157
          _HasBoneName = False
          _HasOffset = False
          _HasRadius = False
          _HasBounds = False
          _HasConservativeBounds = False
          _HasBoneBounds = False
          _HasMaterials = False
          _HasMeshOrigin = False
          _HasRotOrigin = False
          _HasRefSkeleton = False
          _HasSkeletalDepth = False
          _HasExtraNameAfterLods = False
          _HasNameArrayAfterLods = False
          IsSupported = False
        ' This is the only id that reads an object reference array after the materials.
        Case GameId.AliensCM_V787_L47
          _HasUnknownObjectReferenceArrayAfterMaterials = True
          IsSupported = True
        Case GameId.CrimeCraft_V576_L5
          IsSupported = False
        Case GameId.Legendary_V567_L39
          IsSupported = False
        Case GameId.SpecialForce2_V904_L9, GameId.SpecialForce2_V904_L14
          IsSupported = False
        Case GameId.ArmyOf2_V445_L79
          IsSupported = False
        ' Keeps the default flags; only support depends on the platform.
        Case GameId.DestroyAllHumans_V539_L90
          IsSupported = Profile.Platform <> UPK.Utils.GameProfiles.Platforms.PS3
        ' Adds material bones, with the same platform-dependent support as the cases above.
        Case GameId.MK_MortalKombatVsDCUniverse_V402_L30
          _HasMaterialBones = True
          IsSupported = Profile.Platform <> UPK.Utils.GameProfiles.Platforms.PS3
        Case GameId.LostPlanet3_V860_L97, GameId.LostPlanet3_V860_L98
          IsSupported = False
        ' Unlisted ids are read with the default flags set at the top of the constructor.
        Case Else
          IsSupported = True
      End Select
    End Sub

    ''' <summary>
    ''' Each getter returns the field of the same name. Within this class those fields are written
    ''' only by the constructor, so a profile's answers are fixed once it is built.
    ''' </summary>
    Public ReadOnly Property HasBoneName As Boolean Implements ISkeletalMeshProfile.HasBoneName
      Get
        Return _HasBoneName
      End Get
    End Property
    Public ReadOnly Property HasOffset As Boolean Implements ISkeletalMeshProfile.HasOffset
      Get
        Return _HasOffset
      End Get
    End Property
    Public ReadOnly Property HasRadius As Boolean Implements ISkeletalMeshProfile.HasRadius
      Get
        Return _HasRadius
      End Get
    End Property
    Public ReadOnly Property HasEdgeSkeleton As Boolean Implements ISkeletalMeshProfile.HasEdgeSkeleton
      Get
        Return _HasEdgeSkeleton
      End Get
    End Property
    Public ReadOnly Property HasUnknownInt32BeforeProperties As Boolean Implements ISkeletalMeshProfile.HasUnknownInt32BeforeProperties
      Get
        Return _HasUnknownInt32BeforeProperties
      End Get
    End Property
    Public ReadOnly Property HasConservativeBounds As Boolean Implements ISkeletalMeshProfile.HasConservativeBounds
      Get
        Return _HasConservativeBounds
      End Get
    End Property
    Public ReadOnly Property HasBoneBounds As Boolean Implements ISkeletalMeshProfile.HasBoneBounds
      Get
        Return _HasBoneBounds
      End Get
    End Property
    Public ReadOnly Property HasExtraNameAfterLods As Boolean Implements ISkeletalMeshProfile.HasExtraNameAfterLods
      Get
        Return _HasExtraNameAfterLods
      End Get
    End Property
    Public ReadOnly Property HasNameArrayAfterLods As Boolean Implements ISkeletalMeshProfile.HasNameArrayAfterLods
      Get
        Return _HasNameArrayAfterLods
      End Get
    End Property
    Public ReadOnly Property HasBounds As Boolean Implements ISkeletalMeshProfile.HasBounds
      Get
        Return _HasBounds
      End Get
    End Property
    Public ReadOnly Property HasMaterials As Boolean Implements ISkeletalMeshProfile.HasMaterials
      Get
        Return _HasMaterials
      End Get
    End Property
    Public ReadOnly Property HasMeshOrigin As Boolean Implements ISkeletalMeshProfile.HasMeshOrigin
      Get
        Return _HasMeshOrigin
      End Get
    End Property
    Public ReadOnly Property HasRotOrigin As Boolean Implements ISkeletalMeshProfile.HasRotOrigin
      Get
        Return _HasRotOrigin
      End Get
    End Property
    Public ReadOnly Property HasRefSkeleton As Boolean Implements ISkeletalMeshProfile.HasRefSkeleton
      Get
        Return _HasRefSkeleton
      End Get
    End Property
    Public ReadOnly Property HasSkeletalDepth As Boolean Implements ISkeletalMeshProfile.HasSkeletalDepth
      Get
        Return _HasSkeletalDepth
      End Get
    End Property
    Public ReadOnly Property HasReferenceSkeleton_MK As Boolean Implements ISkeletalMeshProfile.HasReferenceSkeleton_MK
      Get
        Return _HasReferenceSkeleton_MK
      End Get
    End Property
    Public ReadOnly Property HasMaterialBones As Boolean Implements ISkeletalMeshProfile.HasMaterialBones
      Get
        Return _HasMaterialBones
      End Get
    End Property
    Public ReadOnly Property HasUnknowIntBeforeBoneName As Boolean Implements ISkeletalMeshProfile.HasUnknowIntBeforeBoneName
      Get
        Return _HasUnknowIntBeforeBoneName
      End Get
    End Property
    Public ReadOnly Property HasUnknownObjectReferenceArrayAfterMaterials As Boolean Implements ISkeletalMeshProfile.HasUnknownObjectReferenceArrayAfterMaterials
      Get
        Return _HasUnknownObjectReferenceArrayAfterMaterials
      End Get
    End Property
    Public ReadOnly Property HasSectionDepthBias As Boolean Implements ISkeletalMeshProfile.HasSectionDepthBias
      Get
        Return _HasSectionDepthBias
      End Get
    End Property

    ''' <summary>
    ''' Uses CType, so an argument that does not implement ISkeletalMeshProfile raises
    ''' InvalidCastException instead of returning False, and a Nothing argument fails on the first
    ''' property access. The twenty flags are compared in turn, and the first mismatch returns
    ''' False; IsSupported is not part of this check. A new flag needs its own line here, otherwise
    ''' two profiles that differ only in that flag compare equal.
    ''' </summary>
    Public Overrides Function ArePropertiesEqual(other As IProfile) As Boolean
      Dim typedOther = CType(other, ISkeletalMeshProfile)
      If Not typedOther.HasBoneName = HasBoneName Then Return False
      If Not typedOther.HasOffset = HasOffset Then Return False
      If Not typedOther.HasRadius = HasRadius Then Return False
      If Not typedOther.HasEdgeSkeleton = HasEdgeSkeleton Then Return False
      If Not typedOther.HasUnknownInt32BeforeProperties = HasUnknownInt32BeforeProperties Then Return False
      If Not typedOther.HasConservativeBounds = HasConservativeBounds Then Return False
      If Not typedOther.HasBoneBounds = HasBoneBounds Then Return False
      If Not typedOther.HasExtraNameAfterLods = HasExtraNameAfterLods Then Return False
      If Not typedOther.HasNameArrayAfterLods = HasNameArrayAfterLods Then Return False
      If Not typedOther.HasBounds = HasBounds Then Return False
      If Not typedOther.HasMaterials = HasMaterials Then Return False
      If Not typedOther.HasMeshOrigin = HasMeshOrigin Then Return False
      If Not typedOther.HasRotOrigin = HasRotOrigin Then Return False
      If Not typedOther.HasRefSkeleton = HasRefSkeleton Then Return False
      If Not typedOther.HasSkeletalDepth = HasSkeletalDepth Then Return False
      If Not typedOther.HasReferenceSkeleton_MK = HasReferenceSkeleton_MK Then Return False
      If Not typedOther.HasMaterialBones = HasMaterialBones Then Return False
      If Not typedOther.HasUnknowIntBeforeBoneName = HasUnknowIntBeforeBoneName Then Return False
      If Not typedOther.HasUnknownObjectReferenceArrayAfterMaterials = HasUnknownObjectReferenceArrayAfterMaterials Then Return False
      If Not typedOther.HasSectionDepthBias = HasSectionDepthBias Then Return False
      Return True
    End Function

    ''' <summary>
    ''' Backing fields for the properties above; any flag that no constructor branch sets stays at
    ''' the Boolean default of False.
    ''' </summary>
    Private _HasBoneName As Boolean
    Private _HasOffset As Boolean
    Private _HasRadius As Boolean
    Private _HasEdgeSkeleton As Boolean
    Private _HasUnknownInt32BeforeProperties As Boolean
    Private _HasConservativeBounds As Boolean
    Private _HasBoneBounds As Boolean

    Private _HasExtraNameAfterLods As Boolean
    Private _HasNameArrayAfterLods As Boolean
    Private _HasBounds As Boolean
    Private _HasMaterials As Boolean
    Private _HasMeshOrigin As Boolean
    Private _HasRotOrigin As Boolean
    Private _HasRefSkeleton As Boolean
    Private _HasSkeletalDepth As Boolean
    Private _HasReferenceSkeleton_MK As Boolean
    Private _HasMaterialBones As Boolean
    Private _HasUnknowIntBeforeBoneName As Boolean
    Private _HasUnknownObjectReferenceArrayAfterMaterials As Boolean
    Private _HasSectionDepthBias As Boolean
  End Class
End Namespace
