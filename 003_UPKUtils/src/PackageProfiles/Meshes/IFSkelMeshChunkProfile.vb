' Switches for a skeletal mesh chunk's optional fields: rigid and soft vertex counts, an array
' after soft vertices, influences and texture coordinates.
Namespace PackageProfiles.Meshes
Public Interface IFSkelMeshChunkProfile
    Inherits IProfile

    ReadOnly Property HasNumRigidVerts As Boolean

    'BX Decl
    ReadOnly Property HasNumSoftVerts As Boolean

    'BX Decl
    ReadOnly Property HasFMesh3Unk4_MKArrayAfterSoftVerts As Boolean
    ReadOnly Property HasMaxInfluences As Boolean
    ReadOnly Property HasNumTexCoords As Boolean
End Interface
End Namespace
