' Collects, for one package profile, every layout switch a static LOD model reader needs. These
' are which optional arrays and counters are present, the element size of the bulk data and of the
' F24 array, and whether the layout is supported. The constructor works in three stages whose
' order matters. FileVersion thresholds set a baseline, and the GameId switch then overrides
' single values in either direction and decides support. A final check rejects any FileVersion
' below 215 regardless of game. Each value is exposed through a read-only property, and
' ArePropertiesEqual compares all of them between two profiles.
Namespace PackageProfiles.Meshes
    ''' <summary>
    ''' Properties that would otherwise require version checks
    ''' </summary>
    Public Class FStaticLODModelProfile
        Inherits ProfileBase
        Implements IFStaticLODModelProfile

        ''' <summary>
        ''' Every field is written only in the constructor. Flags that no version threshold touches
        ''' stay False unless a game case turns them on.
        ''' </summary>
        Private _HasExtraTriangleIndices As Boolean
        Private _HasF74ByteArray As Boolean
        Private _HasChunks As Boolean             'f50
        Private _HasF80Int32 As Boolean
        Private _HasNumVertices As Boolean
        Private _HasEdges As Boolean              'f78
        Private _HasNumUVSets As Boolean
        Private _HasGPUSkin As Boolean
        Private _HasExtraVertexInfluences As Boolean
        Private _HasIndexBuffer2 As Boolean
        Private _HasPropertyBasedVertexColors As Boolean
        Private _HasUsedBonesAsByte As Boolean
        Private _HasFTRMeshUnkStream As Boolean

        Private _HasUnknownInt32AfterBulkData As Boolean

        ''' <summary>
        ''' Stays 0 below FileVersion 221. Otherwise it is 2 below 806 and 4 from 806 on, unless a
        ''' game case overrides it.
        ''' </summary>
        Private _BulkDataElementSize As Integer

        Private _HasExtraBoneWeightArray As Boolean

        Private _HasUnknownInt32BeforeLodSections As Boolean
        Private _HasExtraFByteBulkData As Boolean
        Private _HasFMesh3Unk4_MKAfterGPUSkin As Boolean

        ''' <summary>
        ''' 0 below FileVersion 207 and 1 from there on; some game cases set 2 or 4 instead.
        ''' </summary>
        Private _F24ArrayItemSize As Integer

        ''' <summary>
        ''' Builds the whole profile in one pass; the property getters only return the stored
        ''' values.
        ''' </summary>
        Public Sub New(profile As PackageProfileId)
            MyBase.New(profile, "FStaticLODModel")

            ' These three fields vanish from FileVersion 686 on, so a value of 685 still carries
            ' them and 686 does not.
            If profile.FileVersion < 686 Then
                _HasExtraTriangleIndices = True
                _HasF74ByteArray = True
                _HasEdges = True
            End If
            ' Because the closing check rejects anything under 215, every supported profile gets
            ' these three fields unless a game case clears one.
            If profile.FileVersion >= 215 Then
                _HasChunks = True
                _HasF80Int32 = True
                _HasNumVertices = True
            End If

            'FStaticLODModel
            If profile.FileVersion >= 207 Then
                _F24ArrayItemSize = 1
            End If

            'FStaticLODModel
            If profile.FileVersion >= 221 Then
                ' Worked example: FileVersion 800 gives 2-byte elements and 806 gives 4.
                ' FileVersion 218 leaves the size at 0 because it is below 221.
                If profile.FileVersion < 806 Then
                    _BulkDataElementSize = 2
                Else
                    _BulkDataElementSize = 4
                End If
            End If

            ' The thresholds are independent. FileVersion 700 turns on the GPU skin and extra
            ' influences, but not the UV-set count (709), property-based colors (710) or the
            ' second index buffer (841).
            If profile.FileVersion >= 333 Then
                _HasGPUSkin = True
            End If
            If profile.FileVersion >= 534 Then
                _HasExtraVertexInfluences = True
            End If
            If profile.FileVersion >= 709 Then
                _HasNumUVSets = True
            End If
            If profile.FileVersion >= 710 Then
                _HasPropertyBasedVertexColors = True
            End If
            If profile.FileVersion >= 841 Then
                _HasIndexBuffer2 = True
            End If

            ' Every branch of the Select below assigns IsSupported, so the final value comes from
            ' the matched case and then the version floor.
            IsSupported = False 'default

            Select Case profile.GameId
                ' Unsupported ids still keep the version-derived flags, so their properties are
                ' filled in even though IsSupported is False.
                Case GameId.Fury_V407_L26,
                     GameId.Fury_V407_L36
                    'Possible String source: http://urlteam.wikidot.com/games
                    'Archived/Unreleased Xbox 360 game 
                    'Is version 407 but properties are modified further
                    IsSupported = False


                ' Keeps the version baseline except for the flags cleared below, and adds the
                ' extra field after the GPU skin data; these are the only ids with that field.
                Case GameId.MK_MortalKombatKompleteEdition_V472_L46,
                         GameId.MK_Injustice_V573_L49

                    'FStaticLODModel (same structure as MKX just missing two FMesh3 int flags)
                    _HasFMesh3Unk4_MKAfterGPUSkin = True

                    'FStaticLODModel
                    _HasFTRMeshUnkStream = False

                    'FStaticMeshVertexStream not fully supported

                    'FStaticLODModel
                    _HasPropertyBasedVertexColors = False
                    _HasExtraVertexInfluences = False
                    _HasIndexBuffer2 = False
                    _HasExtraBoneWeightArray = False

                    IsSupported = True

                ' Clears the same flags as the case above. Instead of the GPU-skin extra, it turns
                ' on the count before the LOD sections and the extra byte bulk data, and these ids
                ' are the only ones with either.
                Case GameId.MK_MortalKombatX_V677_L157,
                     GameId.Injustice2_V732_L157,
                         GameId.MortalKombat11_v769L157
                    'FStaticLODModel 
                    _HasUnknownInt32BeforeLodSections = True 'It is something new I discovered last night in MKX, its a count of items before the LOD sections
                    _HasExtraFByteBulkData = True

                    'FStaticLODModel
                    _HasFTRMeshUnkStream = False

                    'FStaticMeshVertexStream
                    _HasPropertyBasedVertexColors = False

                    'FStaticLODModel
                    _HasExtraVertexInfluences = False
                    _HasIndexBuffer2 = False
                    _HasExtraBoneWeightArray = False

                    IsSupported = True


                Case GameId.TomClancyEndWar_V329_L0
                    'Need can't find file
                    'FSkeletalMeshLODModel
                    'FStaticLODModel
                    IsSupported = False 'Close but it will take some work

                ' Spells out the pre-686 and 215 fields, so the result does not depend on these
                ' ids' FileVersion. Triangle indices, the F74 array and edges are off; chunks, F80
                ' and the vertex count are on.
                Case GameId.Borderlands_V584_L57, GameId.Borderlands_V584_L58, GameId.Borderlands_V595_L58, GameId.BorderlandsGOTY_V594_L58_OverrideV584
                    'FStaticLODModel - Borderlands 1 from game updates
                    _HasExtraTriangleIndices = False
                    _HasF74ByteArray = False
                    _HasChunks = True
                    _HasF80Int32 = True
                    _HasNumVertices = True
                    _HasEdges = False

                    IsSupported = True


                ' Like the case above, but it leaves HasExtraTriangleIndices to the version check.
                ' It also pins the F24 size at 1 and clears the second index buffer, whatever
                ' FileVersion would give.
                Case GameId.Borderlands2_V832_L46, GameId.Borderlands2VR_V895_L46_OverrideV832
                    'FStaticLODModel - Borderlands 2
                    _HasF74ByteArray = False
                    _HasChunks = True
                    _HasF80Int32 = True
                    _HasNumVertices = True
                    _HasEdges = False

                    'FStaticLODModel - Borderlands 2
                    _F24ArrayItemSize = 1

                    'FStaticLODModel
                    _HasIndexBuffer2 = False

                    IsSupported = True

                Case GameId.GoWU_V835_L56
                    IsSupported = False

                Case GameId.Frontlines_V433_L52,
                    GameId.Frontlines_V576_L100
                    'Modify placement of struct in array
                    IsSupported = False

                Case GameId.Strangle_V375_L25
                    IsSupported = True

                ' Only the F24 element size differs from the baseline here.
                Case GameId.DmC_V845_L4
                    'FStaticLODModel
                    'array size is 2 
                    _F24ArrayItemSize = 2

                    IsSupported = True


                ' The only case that turns on the extra bone weight array. The bulk data size is
                ' pinned to 2, even where a FileVersion of 806 or more would have given 4.
                Case GameId.Batman4ArkhamKnight_V863_L32995
                    'FStaticLODModel
                    'f24 is 4 bytes
                    _F24ArrayItemSize = 4

                    'FSkinWeightProfilesData
                    _HasExtraBoneWeightArray = True

                    'FStaticLODModel
                    _BulkDataElementSize = 2


                    IsSupported = True

                Case GameId.Batman3Gangland_V806_L102
                    'Batman vs Two Face FStaticLODModel but latest version???
                    'General is latest version..

                    IsSupported = True


                Case GameId.APB_V547_L31,
                    GameId.APB_V547_L32
                    'UpkModifier.ms
                    IsSupported = False

                ' Adds only the unknown stream on top of the version baseline.
                Case GameId.Transformers_V511_L144,
                    GameId.Transformers_V511_L145
                    _HasFTRMeshUnkStream = True

                    IsSupported = True

                ' Besides adding the unknown stream and byte-sized used bones, this branch clears
                ' HasF80Int32 while keeping chunks and the vertex count. So the three fields that
                ' the 215 threshold sets together diverge here.
                Case GameId.Transformers_V537_L174
                    'FTRMesh structure example ver 537
                    _HasFTRMeshUnkStream = True
                    _HasExtraTriangleIndices = False
                    _HasUsedBonesAsByte = True

                    'FStaticLODModel
                    'FStaticLODModel f50
                    'FStaticLODModel
                    'CHANGES
                    _HasF74ByteArray = False
                    _HasChunks = True
                    _HasF80Int32 = False
                    _HasNumVertices = True
                    _HasEdges = False

                    'FStaticLODModel
                    _HasExtraVertexInfluences = False

                    IsSupported = True

                ' Every pre-686 field and F80 is cleared, and BulkDataElementSize becomes 0, as
                ' below 221. The UV-set count, property colors, extra influences and second index
                ' buffer are removed. Chunks, the vertex count and the GPU skin stay as their
                ' thresholds set them.
                Case GameId.Transformers_V846_L181_OverrideV566
                    'FTRMesh structure example ver 537
                    _HasExtraTriangleIndices = False

                    'FStaticLODModel
                    _HasF74ByteArray = False

                    'FStaticLODModel
                    _HasF80Int32 = False

                    'FStaticLODModel
                    _HasEdges = False

                    'FStaticMeshVertexStream                     
                    _HasUsedBonesAsByte = True

                    'FStaticMeshVertexStream     
                    _BulkDataElementSize = 0

                    'FStaticMeshVertexStream
                    _HasNumUVSets = False

                    'FTRMesh
                    _HasFTRMeshUnkStream = True

                    'FStaticMeshVertexStream
                    _HasPropertyBasedVertexColors = False

                    'FStaticLODModel
                    _HasExtraVertexInfluences = False
                    _HasIndexBuffer2 = False

                    IsSupported = True

                Case GameId.TomClancyR6Vegas2_V241_L71
                    'version is only 241 so possibly vertex buffer changes not implemented
                    'may also need to adjust FBox and FVector since double (I think they are often are float)
                    'Weird version layout compared to TomClancyEndWar_V329_L0
                    IsSupported = False

                Case GameId.ArmyOf2_V445_L79,
                     GameId.ArmyOf2_V482_L22,
                     GameId.ArmyOf2_V483_L4317
                    'Export compression and major changes
                    IsSupported = False

                ' The only case with the extra int after bulk data; every other value follows the
                ' version baseline.
                Case GameId.Bioshock3_V727_L75,
                    GameId.Bioshock3_V727_L78
                    'On last lod section for SKMeshSectionLarge blocks
                    'An extra int32 is present right after bulk data
                    _HasUnknownInt32AfterBulkData = True

                    IsSupported = True

                Case GameId.RememberMe_V832_L21,
                         GameId.RememberMe_V893_L21
                    'Not added to UPA Somehow
                    'Can't find file
                    'Export compression and major changes
                    IsSupported = False

                Case GameId.MOH2010_V581_L58
                    'Can't find file to verify indices for USItem.USAmmo_50Cal:SkeletalMeshComponent_0
                    'Failed to find file to verfiy SniperRifle009.Skin_SniperRifle009_Dup_3
                    'MANY shader model 3 shaders failed to find
                    'Failed to find
                    IsSupported = False

                Case GameId.FiftyCent_V538_L73
                    'No upk
                    'No videos
                    'Wiki supported but does not say if upk or urls are available
                    IsSupported = False

                ' Clears the extra influences that FileVersion 534 and above would otherwise turn
                ' on.
                Case GameId.MirrorsEdge_V536_L43
                    _HasExtraVertexInfluences = False

                    IsSupported = True

                Case GameId.Guilty_V868_L2
                    'Can't find a file
                    'Export compression and other changes
                    IsSupported = False

                ' Clears the UV-set count that FileVersion 709 and above would otherwise turn on.
                Case GameId.HuntedDemonForge_V709_L0
                    'FStaticMeshVertexStream 
                    _HasNumUVSets = False

                    IsSupported = True

                Case Else
                    IsSupported = True
            End Select

            'Unsupported versions
            'FStaticLODModel
            If profile.FileVersion < 215 Then
                IsSupported = False
                SetUnsupportedProfileMessageVersionRange(0, 214)
            End If

        End Sub

        Public ReadOnly Property HasExtraTriangleIndices As Boolean Implements IFStaticLODModelProfile.HasExtraTriangleIndices
            Get
                Return _HasExtraTriangleIndices
            End Get
        End Property

        Public ReadOnly Property HasF74ByteArray As Boolean Implements IFStaticLODModelProfile.HasF74ByteArray
            Get
                Return _HasF74ByteArray
            End Get
        End Property

        Public ReadOnly Property HasChunks As Boolean Implements IFStaticLODModelProfile.HasChunks
            Get
                Return _HasChunks
            End Get
        End Property

        Public ReadOnly Property HasF80Int32 As Boolean Implements IFStaticLODModelProfile.HasF80Int32
            Get
                Return _HasF80Int32
            End Get
        End Property

        Public ReadOnly Property HasNumVertices As Boolean Implements IFStaticLODModelProfile.HasNumVertices
            Get
                Return _HasNumVertices
            End Get
        End Property

        Public ReadOnly Property HasEdges As Boolean Implements IFStaticLODModelProfile.HasEdges
            Get
                Return _HasEdges
            End Get
        End Property

        Public ReadOnly Property HasNumUVSets As Boolean Implements IFStaticLODModelProfile.HasNumUVSets
            Get
                Return _HasNumUVSets
            End Get
        End Property

        Public ReadOnly Property HasGPUSkin As Boolean Implements IFStaticLODModelProfile.HasGPUSkin
            Get
                Return _HasGPUSkin
            End Get
        End Property

        Public ReadOnly Property HasExtraVertexInfluences As Boolean Implements IFStaticLODModelProfile.HasExtraVertexInfluences
            Get
                Return _HasExtraVertexInfluences
            End Get
        End Property

        Public ReadOnly Property HasIndexBuffer2 As Boolean Implements IFStaticLODModelProfile.HasIndexBuffer2
            Get
                Return _HasIndexBuffer2
            End Get
        End Property

        Public ReadOnly Property HasPropertyBasedVertexColors As Boolean Implements IFStaticLODModelProfile.HasPropertyBasedVertexColors
            Get
                Return _HasPropertyBasedVertexColors
            End Get
        End Property

        Public ReadOnly Property HasUsedBonesAsByte As Boolean Implements IFStaticLODModelProfile.HasUsedBonesAsByte
            Get
                Return _HasUsedBonesAsByte
            End Get
        End Property

        Public ReadOnly Property HasFTRMeshUnkStream As Boolean Implements IFStaticLODModelProfile.HasFTRMeshUnkStream
            Get
                Return _HasFTRMeshUnkStream
            End Get
        End Property

        Public ReadOnly Property HasUnknownInt32AfterBulkData As Boolean Implements IFStaticLODModelProfile.HasUnknownInt32AfterBulkData
            Get
                Return _HasUnknownInt32AfterBulkData
            End Get
        End Property

        ''' <summary>
        ''' Values set here are 0, 2 or 4. It is 0 below FileVersion 221 or for the one id that
        ''' clears it; otherwise the thresholds or a game case set it.
        ''' </summary>
        Public ReadOnly Property BulkDataElementSize As Integer Implements IFStaticLODModelProfile.BulkDataElementSize
            Get
                Return _BulkDataElementSize
            End Get
        End Property

        Public ReadOnly Property HasExtraBoneWeightArray As Boolean Implements IFStaticLODModelProfile.HasExtraBoneWeightArray
            Get
                Return _HasExtraBoneWeightArray
            End Get
        End Property

        Public ReadOnly Property HasUnknownInt32BeforeLodSections As Boolean Implements IFStaticLODModelProfile.HasUnknownInt32BeforeLodSections
            Get
                Return _HasUnknownInt32BeforeLodSections
            End Get
        End Property

        Public ReadOnly Property HasExtraFByteBulkData As Boolean Implements IFStaticLODModelProfile.HasExtraFByteBulkData
            Get
                Return _HasExtraFByteBulkData
            End Get
        End Property

        Public ReadOnly Property HasFMesh3Unk4_MKAfterGPUSkin As Boolean Implements IFStaticLODModelProfile.HasFMesh3Unk4_MKAfterGPUSkin
            Get
                Return _HasFMesh3Unk4_MKAfterGPUSkin
            End Get
        End Property

        ''' <summary>
        ''' Values set here are 0, 1, 2 or 4. It is 0 only when FileVersion is below 207, which the
        ''' closing floor already marks unsupported.
        ''' </summary>
        Public ReadOnly Property F24ArrayItemSize As Integer Implements IFStaticLODModelProfile.F24ArrayItemSize
            Get
                Return _F24ArrayItemSize
            End Get
        End Property

        ''' <summary>
        ''' Compares every stored value, both the Booleans and the two integer sizes, and returns
        ''' False at the first difference; IsSupported is not compared. DirectCast throws
        ''' InvalidCastException for an argument that does not implement IFStaticLODModelProfile.
        ''' </summary>
        Public Overrides Function ArePropertiesEqual(other As IProfile) As Boolean
            Dim p = DirectCast(other, IFStaticLODModelProfile)

            If p.HasExtraTriangleIndices <> HasExtraTriangleIndices Then
                Return False
            ElseIf p.HasF74ByteArray <> HasF74ByteArray Then
                Return False
            ElseIf p.HasChunks <> HasChunks Then
                Return False
            ElseIf p.HasF80Int32 <> HasF80Int32 Then
                Return False
            ElseIf p.HasNumVertices <> HasNumVertices Then
                Return False
            ElseIf p.HasEdges <> HasEdges Then
                Return False
            ElseIf p.HasNumUVSets <> HasNumUVSets Then
                Return False


            ElseIf p.HasGPUSkin <> HasGPUSkin Then
                Return False
            ElseIf p.HasExtraVertexInfluences <> HasExtraVertexInfluences Then
                Return False


            ElseIf p.HasIndexBuffer2 <> HasIndexBuffer2 Then
                Return False
            ElseIf p.HasPropertyBasedVertexColors <> HasPropertyBasedVertexColors Then
                Return False

            ElseIf p.HasUsedBonesAsByte <> HasUsedBonesAsByte Then
                Return False

            ElseIf p.HasFTRMeshUnkStream <> HasFTRMeshUnkStream Then
                Return False

            ElseIf p.HasUnknownInt32AfterBulkData <> HasUnknownInt32AfterBulkData Then
                Return False
            ElseIf p.BulkDataElementSize <> BulkDataElementSize Then
                Return False
            ElseIf p.HasExtraBoneWeightArray <> HasExtraBoneWeightArray Then
                Return False

            ElseIf p.HasUnknownInt32BeforeLodSections <> HasUnknownInt32BeforeLodSections Then
                Return False

            ElseIf p.HasExtraFByteBulkData <> HasExtraFByteBulkData Then
                Return False
            ElseIf p.HasFMesh3Unk4_MKAfterGPUSkin <> HasFMesh3Unk4_MKAfterGPUSkin Then
                Return False


            ElseIf p.F24ArrayItemSize <> F24ArrayItemSize Then
                Return False

            End If

            Return True
        End Function

    End Class

End Namespace
