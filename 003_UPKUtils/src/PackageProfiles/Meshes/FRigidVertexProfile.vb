' Chooses the rigid vertex layout, meaning the number of UV sets and whether a color is present,
' for a package version and game id. Version rules run first, then the Select overrides them for
' specific games or marks them unsupported, so a game case always wins over the version default.
' NumUVSets starts at 1 from its initializer.
Namespace PackageProfiles.Meshes

    Public Class FRigidVertexProfile
        Inherits ProfileBase
        Implements IFRigidVertexProfile


        Public Sub New(profile As PackageProfileId)
            MyBase.New(profile, "FRigidVertex")
            ' There are two stacked thresholds. Version 709 gives 4 UV sets but no color, version
            ' 710 and above gives 4 UV sets plus color, and anything older keeps 1 set without
            ' color.
            If profile.FileVersion >= 709 Then _NumUVSets = 4
            If profile.FileVersion >= 710 Then _HasColor = True
            IsSupported = False
            Select Case profile.GameId
                Case GameId.TomClancyEndWar_V329_L0
                    IsSupported = False
                Case GameId.CrimeCraft_V576_L5
                    IsSupported = False
                Case GameId.TomClancyR6Vegas2_V241_L71
                    IsSupported = False
                Case GameId.MirrorsEdge_V536_L43
                    _NumUVSets = 3
                    IsSupported = True
                Case GameId.MK_MortalKombatVsDCUniverse_V402_L30,
                        GameId.MK_MortalKombatKompleteEdition_V472_L46,
                        GameId.MK_Injustice_V573_L49,
                        GameId.MK_MortalKombatX_V677_L157,
                        GameId.Injustice2_V732_L157,
                        GameId.MortalKombat11_v769L157
                    _NumUVSets = 2
                    IsSupported = True
                Case GameId.Strangle_V375_L25
                    _NumUVSets = 2
                    IsSupported = True
                ' These ids take 2 UV sets and also drop the color that the 710 rule may have
                ' added.
                Case GameId.Transformers_V511_L144,
                        GameId.Transformers_V511_L145,
                        GameId.Transformers_V537_L174,
                        GameId.Transformers_V846_L181_OverrideV566
                    _NumUVSets = 2
                    _HasColor = False
                    IsSupported = True
                Case GameId.Frontlines_V433_L52,
                         GameId.Frontlines_V576_L100
                    IsSupported = False
                Case GameId.MagnaCarta_V446_L25
                    IsSupported = False
                ' Only the UV count is forced to 1 here; HasColor still follows the version rule,
                ' so a version 710 package of this id keeps its color.
                Case GameId.HuntedDemonForge_V709_L0
                    _NumUVSets = 1
                    IsSupported = True
                Case Else
                    IsSupported = True
            End Select
        End Sub
        Public ReadOnly Property NumUVSets As Integer = 1 Implements IFRigidVertexProfile.NumUVSets

        Public ReadOnly Property HasColor As Boolean Implements IFRigidVertexProfile.HasColor

        ''' <summary>
        ''' Two profiles are equal only when both the UV count and the color flag match.
        ''' </summary>
        Public Overrides Function ArePropertiesEqual(other As IProfile) As Boolean
            Dim p As IFRigidVertexProfile = DirectCast(other, IFRigidVertexProfile)
            If p.NumUVSets <> Me.NumUVSets Then Return False
            If p.HasColor <> Me.HasColor Then Return False
            Return True
        End Function
    End Class
End Namespace
