' Switches for a skeletal mesh LOD model, each naming an optional block or field that may appear;
' two integer members give sizes instead of presence, the F24 array item size and the bulk data
' element size.
Namespace PackageProfiles.Meshes
Public Interface IFStaticLODModelProfile
    Inherits IProfile

    ReadOnly Property HasUnknownInt32BeforeLodSections As Boolean

    '[ME SOW]
    ReadOnly Property HasExtraTriangleIndices As Boolean
    'Because Int32 variables have negative value
    ReadOnly Property HasF74ByteArray As Boolean

    ''' <summary>
    ''' A separate switch from the like-named HasChunks on IFSkeletalMeshVertexInfluencesProfile;
    ''' the two are set independently.
    ''' </summary>
    ReadOnly Property HasChunks As Boolean
    ReadOnly Property HasF80Int32 As Boolean
    ReadOnly Property HasNumVertices As Boolean
    ReadOnly Property HasEdges As Boolean

    'Skel=VJointPos_MK[12]:48... Static=FStaticMeshVertex_MK[6]:24
    ReadOnly Property F24ArrayItemSize As Integer

    ''' <summary>
    ''' By default: 24
    ''' </summary>
    ReadOnly Property BulkDataElementSize As Integer

    'BX Decl, Mafia3
    ReadOnly Property HasExtraFByteBulkData As Boolean

    ReadOnly Property HasNumUVSets As Boolean

    ReadOnly Property HasGPUSkin As Boolean
    ''' <summary>
    ''' Pairs with HasGPUSkin by name; IFSkelMeshChunkProfile has a like-named switch placed after
    ''' soft vertices.
    ''' </summary>
    ReadOnly Property HasFMesh3Unk4_MKAfterGPUSkin As Boolean

    ReadOnly Property HasExtraVertexInfluences As Boolean

    ReadOnly Property HasIndexBuffer2 As Boolean

    ReadOnly Property HasPropertyBasedVertexColors As Boolean

    ReadOnly Property HasUsedBonesAsByte As Boolean

    ReadOnly Property HasFTRMeshUnkStream As Boolean

    ReadOnly Property HasUnknownInt32AfterBulkData As Boolean

    'declasified
    ReadOnly Property HasExtraBoneWeightArray As Boolean

End Interface
End Namespace
