' Derives the vertex buffer layout for skeletal meshes from the platform, file version and game
' id. The constructor applies platform and version rules first, then a Select that either rejects
' a game or overrides some of those flags, so a per-game case always has the last word.
' Initializers set DefaultNumUVSets to 1, HasbUseFullPrecisionUVs to True and DefaultVertexType to
' Undefined before the constructor body runs; the body changes them only on the paths shown.
' ArePropertiesEqual checks all eleven properties, so two profiles match only when every layout
' decision agrees.
Imports UPK.Utils.Core.Meshes
Imports UPK.Utils.GameProfiles

Namespace PackageProfiles.Meshes

    Public Class FSkeletalMeshVertexBufferProfile
        Inherits ProfileBase
        Implements IFSkeletalMeshVertexBufferProfile


        Public Sub New(profile As PackageProfileId)
            MyBase.New(profile, "FSkeletalMeshVertexBuffer")
            ' This value depends only on the platform, never on version or game. A package from
            ' one of these two platforms below version 592 can therefore have CanUsePackedPosition
            ' True while HasbUsePackedPosition stays False.
            _CanUsePackedPosition = profile.Platform = Platforms.PS3 OrElse profile.Platform = Platforms.XBox360
            ' With an unlisted game id, version 600 sets the packed position, origin and extension
            ' flags but not the UV-count flag. Version 720 sets all four, and version 480 sets
            ' none and also switches the defaults below.
            If profile.FileVersion >= 709 Then
                _HasNumUVSets = True
            End If
            If profile.FileVersion >= 592 Then
                _HasbUsePackedPosition = True
                _HasMeshOrigin = True
                _HasMeshExtension = True
            End If
            ' Below 493 the full-precision UV flag is cleared and the default vertex type becomes
            ' Soft; from 493 on they stay True and Undefined.
            If profile.FileVersion < 493 Then
                _HasbUseFullPrecisionUVs = False
                _DefaultVertexType = VertexType.Soft
            End If
            IsSupported = False
            Select Case profile.GameId
                Case GameId.GoWU_V835_L56
                    IsSupported = False
                Case GameId.Huxley_V402_L0, GameId.Huxley_V402_L10, GameId.Huxley_V491_L13_16, GameId.Huxley_V496_L16, GameId.Huxley_V496_L17_21, GameId.Huxley_V496_L22_23
                    IsSupported = False
                Case GameId.AVA_V451_L52, GameId.AVA_V451_L53
                    IsSupported = False
                Case GameId.Frontlines_V433_L52,
                         GameId.Frontlines_V576_L100
                    IsSupported = False
                Case GameId.ArmyOf2_V483_L4317, GameId.ArmyOf2_V445_L79
                    IsSupported = False
                ' Sets the UV-count flag at any version, whereas the version rule only sets it
                ' from 709.
                Case GameId.MirrorsEdge_V536_L43
                    _HasNumUVSets = True
                    IsSupported = True
                ' Forces the UV-count flag on and removes the three flags that the 592 rule may
                ' have set.
                Case GameId.Transformers_V511_L144,
                        GameId.Transformers_V511_L145,
                        GameId.Transformers_V537_L174,
                         GameId.Transformers_V846_L181_OverrideV566
                    _HasNumUVSets = True
                    _HasbUsePackedPosition = False
                    _HasMeshOrigin = False
                    _HasMeshExtension = False
                    IsSupported = True
                Case GameId.MOH2010_V581_L58
                    IsSupported = False
                ' Only the default UV set count changes, to 2; all version-derived flags stay as
                ' computed.
                Case GameId.MK_Injustice_V573_L49
                    _DefaultNumUVSets = 2
                    IsSupported = True
                Case GameId.MK_MortalKombatX_V677_L157, GameId.Injustice2_V732_L157, GameId.MortalKombat11_v769L157
                    IsSupported = False
                Case GameId.CrimeCraft_V576_L5
                    IsSupported = False
                Case GameId.LostPlanet3_V860_L97, GameId.LostPlanet3_V860_L98
                    IsSupported = False
                ' Only this case turns on the three extra layout flags; every other id leaves them
                ' False.
                Case GameId.Batman4ArkhamKnight_V863_L32995
                    _HasUnknownFVectorArray = True
                    _HasInt32AfterUnknownFVectorArray = True
                    _HasBatmanVertexType = True
                    IsSupported = True
                ' Removes the three 592 flags but leaves the UV-count flag as the version rule set
                ' it.
                Case GameId.Borderlands_V595_L58, GameId.BorderlandsGOTY_V594_L58_OverrideV584
                    _HasbUsePackedPosition = False
                    _HasMeshOrigin = False
                    _HasMeshExtension = False
                    IsSupported = True
                ' Clears the UV-count flag that version 709 or later would otherwise set.
                Case GameId.HuntedDemonForge_V709_L0
                    _HasNumUVSets = False
                    IsSupported = True
                Case Else
                    IsSupported = True
            End Select
        End Sub

        Public ReadOnly Property HasNumUVSets As Boolean Implements IFSkeletalMeshVertexBufferProfile.HasNumUVSets

        Public ReadOnly Property HasbUsePackedPosition As Boolean Implements IFSkeletalMeshVertexBufferProfile.HasbUsePackedPosition

        Public ReadOnly Property HasMeshOrigin As Boolean Implements IFSkeletalMeshVertexBufferProfile.HasMeshOrigin

        Public ReadOnly Property HasMeshExtension As Boolean Implements IFSkeletalMeshVertexBufferProfile.HasMeshExtension

        Public ReadOnly Property HasUnknownFVectorArray As Boolean Implements IFSkeletalMeshVertexBufferProfile.HasUnknownFVectorArray

        Public ReadOnly Property HasInt32AfterUnknownFVectorArray As Boolean Implements IFSkeletalMeshVertexBufferProfile.HasInt32AfterUnknownFVectorArray

        Public ReadOnly Property HasBatmanVertexType As Boolean Implements IFSkeletalMeshVertexBufferProfile.HasBatmanVertexType

        Public ReadOnly Property DefaultNumUVSets As Integer = 1 Implements IFSkeletalMeshVertexBufferProfile.DefaultNumUVSets

        Public ReadOnly Property HasbUseFullPrecisionUVs As Boolean = True Implements IFSkeletalMeshVertexBufferProfile.HasbUseFullPrecisionUVs

        Public ReadOnly Property DefaultVertexType As VertexType = VertexType.Undefined Implements IFSkeletalMeshVertexBufferProfile.DefaultVertexType

        Public ReadOnly Property CanUsePackedPosition As Boolean Implements IFSkeletalMeshVertexBufferProfile.CanUsePackedPosition

        Public Overrides Function ArePropertiesEqual(other As IProfile) As Boolean
            ' The checks run in a different order from the declarations but cover all eleven
            ' properties. Any mismatch returns False at once, and an argument that does not
            ' implement the interface makes DirectCast throw.
            Dim p As IFSkeletalMeshVertexBufferProfile = DirectCast(other, IFSkeletalMeshVertexBufferProfile)
            If p.HasNumUVSets <> Me.HasNumUVSets Then Return False
            If p.HasbUsePackedPosition <> Me.HasbUsePackedPosition Then Return False
            If p.HasMeshOrigin <> Me.HasMeshOrigin Then Return False
            If p.HasUnknownFVectorArray <> Me.HasUnknownFVectorArray Then Return False
            If p.HasInt32AfterUnknownFVectorArray <> Me.HasInt32AfterUnknownFVectorArray Then Return False
            If p.HasBatmanVertexType <> Me.HasBatmanVertexType Then Return False
            If p.DefaultNumUVSets <> Me.DefaultNumUVSets Then Return False
            If p.HasbUseFullPrecisionUVs <> Me.HasbUseFullPrecisionUVs Then Return False
            If p.DefaultVertexType <> Me.DefaultVertexType Then Return False
            If p.HasMeshExtension <> Me.HasMeshExtension Then Return False
            If p.CanUsePackedPosition <> Me.CanUsePackedPosition Then Return False
            Return True
        End Function
    End Class
End Namespace
