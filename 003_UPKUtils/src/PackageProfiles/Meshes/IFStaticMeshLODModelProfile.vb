' Layout of a static mesh LOD model: which streams appear (color, shadow volume, normal), where
' the shadow volume stream sits, which extra index lists follow, and how many trailing values to
' skip. Version is an integer value, not a presence switch.
Namespace PackageProfiles.Meshes
Public Interface IFStaticMeshLODModelProfile
    Inherits IProfile

    ReadOnly Property Version As Integer
    ReadOnly Property HasColorStream As Boolean


    ReadOnly Property HasShadowVolumeStream As Boolean

    ReadOnly Property HasMKNormalStream As Boolean
    ReadOnly Property HasMKNormalStreamBinormals As Boolean

    'Mafia II
    ReadOnly Property HasShadowVolumeStreamAfterVertexStream As Boolean

    ReadOnly Property HasEdges As Boolean

    'Extra Index [ Bureau > XCOMDeclassified ]
    ReadOnly Property HasIndices2 As Boolean

    ReadOnly Property HasIndices3 As Boolean
    ReadOnly Property HasInt32BeforeIndices3 As Boolean
    ReadOnly Property IgnoreFByteBulkDataElementCount As Boolean
    ReadOnly Property HasFTRMeshUnkStream As Boolean
    ''' <summary>
    ''' Measured in Int32 values, whereas AfterIndices3UnknownByteCount is measured in bytes.
    ''' </summary>
    ReadOnly Property AfterIndicesInt32Count As Integer

    'BX DECL ?
    ReadOnly Property HasInt32BeforeIndices As Boolean
    ReadOnly Property AfterIndices3UnknownByteCount As Integer

    'BXDECL
    ReadOnly Property HasUnk128Int32BulkArray As Boolean
End Interface
End Namespace
