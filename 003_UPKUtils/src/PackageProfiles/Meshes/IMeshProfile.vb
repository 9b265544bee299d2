' Aggregates the mesh-related sub-profiles: static and skeletal mesh top-level switches, kDOP
' nodes and triangles, the static mesh LOD model with its sections, streams, index buffer, edges,
' bones and joint positions, and the skeletal LOD model with sections, index buffer, chunks,
' vertices, vertex buffer, influences and material bones. IPackageProfile.Mesh exposes it, so mesh
' readers reach each part through this one object.
Namespace PackageProfiles.Meshes
Public Interface IMeshProfile
    Inherits IProfile

    ReadOnly Property StaticMesh As IStaticMeshProfile
    ReadOnly Property SkeletalMesh As ISkeletalMeshProfile

    ReadOnly Property FkDOPNode As IFkDOPNodeProfile
    ReadOnly Property FkDOPTriangle As IFkDOPTriangleProfile

    '[FStaticMeshLODModel]
    ReadOnly Property FStaticMeshLODModel As IFStaticMeshLODModelProfile
    ReadOnly Property FStaticMeshSection As IFStaticMeshSectionProfile
    ReadOnly Property FStaticMeshVertexStream As IFStaticMeshVertexStreamProfile
    ReadOnly Property FStaticMeshUVStream As IFStaticMeshUVStreamProfile
    ReadOnly Property FStaticMeshUVItem As IFStaticMeshUVItemProfile
    ReadOnly Property FStaticMeshColorStream As IFStaticMeshColorStreamProfile
    ReadOnly Property FIndexBuffer As IFIndexBufferProfile
    ReadOnly Property FEdge As IFEdgeProfile
    ReadOnly Property FMeshBone As IFMeshBoneProfile
    ReadOnly Property VJointPos As IVJointPosProfile

    '[FSkeletalMeshLODModel]
    ReadOnly Property FStaticLODModel As IFStaticLODModelProfile
    ReadOnly Property FSkelMeshSection As IFSkelMeshSectionProfile
    ReadOnly Property FSkelIndexBuffer As IFSkelIndexBufferProfile
    ReadOnly Property FSkelMeshChunk As IFSkelMeshChunkProfile
    ReadOnly Property FRigidVertex As IFRigidVertexProfile
    ReadOnly Property FSoftVertex As IFSoftVertexProfile
    ReadOnly Property FSkeletalMeshVertexBuffer As IFSkeletalMeshVertexBufferProfile
    ReadOnly Property FGPUVert As IFGPUVertProfile
    ReadOnly Property FSkeletalMeshVertexInfluences As IFSkeletalMeshVertexInfluencesProfile
    ReadOnly Property FMaterialBone As IFMaterialBoneProfile
End Interface
End Namespace
