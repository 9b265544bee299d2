' Describes the soft-skinned vertex layout for a package profile: how many UV sets each vertex
' holds, whether a color follows, and whether bone influence indices and weights come as separate
' arrays. The constructor derives these from FileVersion. The GameId switch then overrides the UV
' count or color for particular games and sets support. No FileVersion floor follows the switch,
' so support depends on GameId alone. ArePropertiesEqual matches two profiles on the three values.
Imports UPK.Utils.PackageProfiles

Namespace PackageProfiles.Meshes
    ''' <summary>
    ''' Properties that would otherwise require version checks
    ''' </summary>
    Public Class FSoftVertexProfile
        Inherits ProfileBase
        Implements IFSoftVertexProfile

        ''' <summary>
        ''' Starts at 1 and stays there below FileVersion 709, unless a game case sets another
        ''' count.
        ''' </summary>
        Private _NumUVSets As Integer = 1
        Private _HasColor As Boolean
        Private _HasSeparateInfluenceIndexAndWeightArrays As Boolean

        Public Sub New(profile As PackageProfileId)
            MyBase.New(profile, "FSoftVertex")

            'FSoftVertex
            If profile.FileVersion >= 333 Then
                _HasSeparateInfluenceIndexAndWeightArrays = True
            End If
            If profile.FileVersion >= 709 Then
                _NumUVSets = 4
            End If
            If profile.FileVersion >= 710 Then
                _HasColor = True
            End If

            IsSupported = False 'default

            Select Case profile.GameId
                ' Leaves the constructor at once, keeping the version-derived values but marking
                ' the profile unsupported.
                Case GameId.TomClancyEndWar_V329_L0
                    'Need can't find file
                    'FSoftVertex
                    IsSupported = False
                    Exit Sub

                Case GameId.CrimeCraft_V576_L5
                    'News images
                    'FStaticMeshVertex serialization is types.. just use whatever ue3pix does
                    IsSupported = False
                    Exit Sub


                Case GameId.TomClancyR6Vegas2_V241_L71
                    'Export compression and major changes
                    IsSupported = False
                    Exit Sub


                ' Only the UV count changes here; color and the influence-array flag still come
                ' from the version checks.
                Case GameId.MirrorsEdge_V536_L43
                    _NumUVSets = 3

                    IsSupported = True


                Case GameId.MK_MortalKombatVsDCUniverse_V402_L30,
                         GameId.MK_MortalKombatKompleteEdition_V472_L46,
                         GameId.MK_Injustice_V573_L49,
                         GameId.MK_MortalKombatX_V677_L157,
                         GameId.Injustice2_V732_L157,
                         GameId.MortalKombat11_v769L157
                    'Strings.MK.txt
                    'MK vs DCU
                    'MKK
                    'Injustice
                    '025A8A7A Plat
                    'MKX
                    'Injustice2
                    _NumUVSets = 2

                    IsSupported = True


                Case GameId.Strangle_V375_L25
                    _NumUVSets = 2

                    IsSupported = True


                ' Besides dropping to 2 UV sets, this branch clears color, so these ids never
                ' report a color, even at FileVersion 710 or above.
                Case GameId.Transformers_V511_L144,
                    GameId.Transformers_V511_L145,
                    GameId.Transformers_V537_L174,
                    GameId.Transformers_V846_L181_OverrideV566
                    _NumUVSets = 2
                    _HasColor = False

                    IsSupported = True


                Case GameId.Frontlines_V433_L52,
                    GameId.Frontlines_V576_L100
                    'Modify placement of struct in array
                    'FSoftVertex
                    IsSupported = False

                Case GameId.MagnaCarta_V446_L25
                    'FStaticMeshVertex serialization is types.. just use whatever ue3pix does
                    IsSupported = False


                ' Resets the UV count to 1, whatever the 709 threshold set; color is left to the
                ' 710 threshold.
                Case GameId.HuntedDemonForge_V709_L0
                    _NumUVSets = 1

                    IsSupported = True


                Case Else
                    IsSupported = True

            End Select
        End Sub

        Public ReadOnly Property NumUVSets As Integer Implements IFSoftVertexProfile.NumUVSets
            Get
                Return _NumUVSets
            End Get
        End Property

        Public ReadOnly Property HasColor As Boolean Implements IFSoftVertexProfile.HasColor
            Get
                Return _HasColor
            End Get
        End Property

        Public ReadOnly Property HasSeparateInfluenceIndexAndWeightArrays As Boolean Implements IFSoftVertexProfile.HasSeparateInfluenceIndexAndWeightArrays
            Get
                Return _HasSeparateInfluenceIndexAndWeightArrays
            End Get
        End Property

        ''' <summary>
        ''' NumUVSets is compared as an integer, so 2 against 4 is a mismatch even when both flags
        ''' agree. Returns False at the first difference and ignores IsSupported.
        ''' </summary>
        Public Overrides Function ArePropertiesEqual(other As IProfile) As Boolean
            Dim p = DirectCast(other, IFSoftVertexProfile)

            If p.NumUVSets <> NumUVSets Then
                Return False
            ElseIf p.HasColor <> HasColor Then
                Return False
            ElseIf p.HasSeparateInfluenceIndexAndWeightArrays <> HasSeparateInfluenceIndexAndWeightArrays Then
                Return False
            End If

            Return True
        End Function
    End Class

End Namespace
