' Vertex stream switches: two vertex type bytes, an Int32 after the vertex count, a UV float
' array.
Namespace PackageProfiles.Meshes
Public Interface IFStaticMeshVertexStreamProfile
    Inherits IProfile


    'UT3
    ReadOnly Property HasVertexTypeByte As Boolean
    ''' <summary>
    ''' A second vertex type byte switch alongside HasVertexTypeByte.
    ''' </summary>
    ReadOnly Property HasBioshockVertexTypeByte As Boolean

    'HIJACK Mafia2.Classic.Static.SM_Appliances.Pdcs17.250_LOD0_SM_Apl_PitBull_Mdl.229:800
    ReadOnly Property HasUnknownInt32AfterNumVerts As Boolean


    ''' <summary>
    ''' Mafia2:Classic, 
    ''' </summary>
    ReadOnly Property HasMeshUVFloatArray As Boolean

End Interface
End Namespace
