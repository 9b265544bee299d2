' Builds a per-game profile describing which optional fields a static mesh UV stream carries,
' decided once in the constructor and exposed through read-only properties. The constructor first
' applies a file-version rule and then lets the game id override it or add flags. It also sets
' IsSupported: listed games with a False branch are marked unsupported, and every game not listed
' falls to Case Else and is supported. ArePropertiesEqual compares all four flags against another
' profile of the same interface.
Namespace PackageProfiles.Meshes
    Public Class FStaticMeshUVStreamProfile
        Inherits ProfileBase
        Implements IFStaticMeshUVStreamProfile

        Private _HasUseFullPrecisionUVs As Boolean
        Private _HasHasNormalsInt32 As Boolean
        Private _HasUnknownInt32AfterHasNormals As Boolean
        ''' <summary>
        ''' Starts True and is cleared only by the two game branches that also clear
        ''' _HasUseFullPrecisionUVs.
        ''' </summary>
        Private _DefaultUseFullPrecisionUVs As Boolean = True

        Public Sub New(ByVal profile As PackageProfileId)
            MyBase.New(profile, "FStaticMeshUVStream")

            If profile.FileVersion >= 474 Then
                _HasUseFullPrecisionUVs = True
            End If

            ' Every branch below, including Case Else, assigns IsSupported again, so this initial
            ' False is always overwritten.
            IsSupported = False
            Select Case profile.GameId
                Case GameId.Turok_V393_L46, GameId.Turok_V393_L58
                    IsSupported = False
                Case GameId.AVA_V451_L52, GameId.AVA_V451_L53
                    IsSupported = False
                Case GameId.MOHA_V421_L11
                    IsSupported = False
                Case GameId.MK_MortalKombatVsDCUniverse_V402_L30, GameId.MK_MortalKombatKompleteEdition_V472_L46, GameId.MK_Injustice_V573_L49, GameId.MK_MortalKombatX_V677_L157, GameId.Injustice2_V732_L157, GameId.MortalKombat11_v769L157
                    _HasUseFullPrecisionUVs = False
                    _DefaultUseFullPrecisionUVs = False
                    IsSupported = True
                Case GameId.A51_V377_L25
                    _HasUseFullPrecisionUVs = False
                    _DefaultUseFullPrecisionUVs = False
                    IsSupported = True
                ' Only the normals flag is added here; the full-precision flag keeps whatever the
                ' file-version test produced.
                Case GameId.Batman2ArkhamCity_V805_L101, GameId.Batman2ArkhamCity_V805_L102, GameId.Batman3_V806_L103, GameId.Batman3ArkhamOriginsPS3_V806_L137, GameId.Batman3ArkhamOriginsXbox12_2012Alpha_V806_L124, GameId.Batman3ArkhamOriginsXbox02_2013Alpha_V806_L125, GameId.Batman3ArkhamOriginsXbox03_2013Alpha_V806_L127, GameId.Batman3ArkhamOriginsXbox04_2013Alpha_V806_L135, GameId.Batman3_V806_L138, GameId.Batman3ArkhamOriginsOnlinePS3_V807_L103, GameId.Batman3_V807_L137, GameId.Batman3ArkhamOrigins_V807_L138, GameId.Batman3Gangland_V806_L102, GameId.Batman3ArkhamOriginsOnline_V807_L104
                    _HasHasNormalsInt32 = True
                    IsSupported = True
                ' Arkham Knight carries the same normals flag as the earlier Batman games plus the
                ' extra int32 that follows it.
                Case GameId.Batman4ArkhamKnight_V863_L32995
                    _HasHasNormalsInt32 = True
                    _HasUnknownInt32AfterHasNormals = True
                    IsSupported = True
                Case GameId.MassEffect3_V684_L185, GameId.MassEffect3_V684_L194, GameId.MassEffect1_V684_L153, GameId.MassEffectLE1_V684_L171, GameId.MassEffectLE2_V684_L168, GameId.MassEffectLE3_V685_L205
                    IsSupported = False
                Case GameId.MOH2010_V581_L58
                    IsSupported = False
                Case GameId.Fury_V407_L36
                    IsSupported = False
                Case GameId.ShadowsDamned_V706_L28
                    IsSupported = False
                Case GameId.Thief4_V721_L148
                    IsSupported = False
                ' Games not listed keep the version-derived flags, with DefaultUseFullPrecisionUVs
                ' still True.
                Case Else
                    IsSupported = True
            End Select
        End Sub

        Public ReadOnly Property HasUseFullPrecisionUVs As Boolean Implements IFStaticMeshUVStreamProfile.HasUseFullPrecisionUVs
            Get
                Return _HasUseFullPrecisionUVs
            End Get
        End Property
        Public ReadOnly Property HasHasNormalsInt32 As Boolean Implements IFStaticMeshUVStreamProfile.HasHasNormalsInt32
            Get
                Return _HasHasNormalsInt32
            End Get
        End Property
        Public ReadOnly Property HasUnknownInt32AfterHasNormals As Boolean Implements IFStaticMeshUVStreamProfile.HasUnknownInt32AfterHasNormals
            Get
                Return _HasUnknownInt32AfterHasNormals
            End Get
        End Property

        Public ReadOnly Property DefaultUseFullPrecisionUVs As Boolean Implements IFStaticMeshUVStreamProfile.DefaultUseFullPrecisionUVs
            Get
                Return _DefaultUseFullPrecisionUVs
            End Get
        End Property

        ''' <summary>
        ''' The CType cast throws InvalidCastException if other does not implement
        ''' IFStaticMeshUVStreamProfile. The flags are compared one by one, and the first mismatch
        ''' returns False.
        ''' </summary>
        Public Overrides Function ArePropertiesEqual(ByVal other As IProfile) As Boolean
            Dim otherProfile = CType(other, IFStaticMeshUVStreamProfile)

            If otherProfile.HasUseFullPrecisionUVs <> HasUseFullPrecisionUVs Then Return False
            If otherProfile.HasHasNormalsInt32 <> HasHasNormalsInt32 Then Return False
            If otherProfile.HasUnknownInt32AfterHasNormals <> HasUnknownInt32AfterHasNormals Then Return False
            If otherProfile.DefaultUseFullPrecisionUVs <> DefaultUseFullPrecisionUVs Then Return False

            Return True
        End Function
    End Class
End Namespace
