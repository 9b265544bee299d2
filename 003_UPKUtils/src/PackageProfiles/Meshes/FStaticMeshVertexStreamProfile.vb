' Builds a per-game profile telling which optional fields a static mesh vertex stream carries,
' chosen entirely from the game id in the constructor. There is no file-version rule here, so each
' flag stays False unless a game branch sets it. IsSupported follows the same pattern as the UV
' stream profile: listed games either set flags and are supported, or are marked unsupported, and
' unlisted games are supported with no extra fields. ArePropertiesEqual checks the four flags
' pairwise.
Namespace PackageProfiles.Meshes
    Public Class FStaticMeshVertexStreamProfile
        Inherits ProfileBase
        Implements IFStaticMeshVertexStreamProfile

        Private _HasVertexTypeByte As Boolean
        Private _HasUnknownInt32AfterNumVerts As Boolean
        Private _HasMeshUVFloatArray As Boolean
        Private _HasBioshockVertexTypeByte As Boolean

        Public Sub New(ByVal profile As PackageProfileId)
            MyBase.New(profile, "FStaticMeshVertexStream")

            ' Every branch, including Case Else, reassigns IsSupported, so this value never
            ' survives the switch.
            IsSupported = False
            Select Case profile.GameId
                ' The Batman 805–807 builds and Arkham Knight all share the same three flags. In
                ' contrast, Batman_V576 below sets only the int32 after the vertex count.
                Case GameId.Batman2ArkhamCity_V805_L101, GameId.Batman2ArkhamCity_V805_L102, GameId.Batman3_V806_L103, GameId.Batman3ArkhamOriginsPS3_V806_L137, GameId.Batman3ArkhamOriginsXbox12_2012Alpha_V806_L124, GameId.Batman3ArkhamOriginsXbox02_2013Alpha_V806_L125, GameId.Batman3ArkhamOriginsXbox03_2013Alpha_V806_L127, GameId.Batman3ArkhamOriginsXbox04_2013Alpha_V806_L135, GameId.Batman3_V806_L138, GameId.Batman3ArkhamOriginsOnlinePS3_V807_L103, GameId.Batman3_V807_L137, GameId.Batman3ArkhamOrigins_V807_L138, GameId.Batman3Gangland_V806_L102, GameId.Batman4ArkhamKnight_V863_L32995, GameId.Batman3ArkhamOriginsOnline_V807_L104
                    _HasVertexTypeByte = True
                    _HasUnknownInt32AfterNumVerts = True
                    _HasMeshUVFloatArray = True
                    IsSupported = True
                Case GameId.Batman_V576_L21
                    _HasUnknownInt32AfterNumVerts = True
                    IsSupported = True
                Case GameId.AVA_V451_L52, GameId.AVA_V451_L53
                    IsSupported = False
                Case GameId.MOH2010_V581_L58
                    IsSupported = False
                Case GameId.ShadowsDamned_V706_L28
                    IsSupported = False
                Case GameId.MassEffect3_V684_L185, GameId.MassEffect3_V684_L194, GameId.MassEffect1_V684_L153, GameId.MassEffectLE1_V684_L171, GameId.MassEffectLE2_V684_L168, GameId.MassEffectLE3_V685_L205
                    IsSupported = False
                ' Bioshock sets its own vertex-type flag and leaves HasVertexTypeByte False, so in
                ' the shown branches the two flags are never True together.
                Case GameId.Bioshock3_V727_L75, GameId.Bioshock3_V727_L78
                    _HasBioshockVertexTypeByte = True
                    IsSupported = True
                Case GameId.RememberMe_V832_L21, GameId.RememberMe_V893_L21
                    IsSupported = False
                Case GameId.Thief4_V721_L148
                    IsSupported = False
                Case GameId.Dust514_V708_L35
                    IsSupported = False
                ' An unlisted game, for example any id not named above, is supported with all four
                ' flags False.
                Case Else
                    IsSupported = True
            End Select
        End Sub

        Public ReadOnly Property HasVertexTypeByte As Boolean Implements IFStaticMeshVertexStreamProfile.HasVertexTypeByte
            Get
                Return _HasVertexTypeByte
            End Get
        End Property
        Public ReadOnly Property HasUnknownInt32AfterNumVerts As Boolean Implements IFStaticMeshVertexStreamProfile.HasUnknownInt32AfterNumVerts
            Get
                Return _HasUnknownInt32AfterNumVerts
            End Get
        End Property
        Public ReadOnly Property HasMeshUVFloatArray As Boolean Implements IFStaticMeshVertexStreamProfile.HasMeshUVFloatArray
            Get
                Return _HasMeshUVFloatArray
            End Get
        End Property
        Public ReadOnly Property HasBioshockVertexTypeByte As Boolean Implements IFStaticMeshVertexStreamProfile.HasBioshockVertexTypeByte
            Get
                Return _HasBioshockVertexTypeByte
            End Get
        End Property

        ''' <summary>
        ''' The cast throws InvalidCastException when other lacks IFStaticMeshVertexStreamProfile.
        ''' The method returns True only when all four flags match.
        ''' </summary>
        Public Overrides Function ArePropertiesEqual(ByVal other As IProfile) As Boolean
            Dim otherProfile = CType(other, IFStaticMeshVertexStreamProfile)

            If otherProfile.HasVertexTypeByte <> HasVertexTypeByte Then Return False
            If otherProfile.HasUnknownInt32AfterNumVerts <> HasUnknownInt32AfterNumVerts Then Return False
            If otherProfile.HasMeshUVFloatArray <> HasMeshUVFloatArray Then Return False
            If otherProfile.HasBioshockVertexTypeByte <> HasBioshockVertexTypeByte Then Return False

            Return True
        End Function
    End Class
End Namespace
