Namespace PackageProfiles.Meshes
''' <summary>
''' Optional vertex influence fields. The current and legacy mappings have separate flags.
''' </summary>
Public Interface IFSkeletalMeshVertexInfluencesProfile
    Inherits IProfile

    ReadOnly Property HasVertexInfluenceMapping As Boolean
    ReadOnly Property HasLegacyVertexInfluenceMapping As Boolean

    ReadOnly Property HasUnknownByteBeforeLegacyMapping As Boolean

    'PS3 Packages
    ReadOnly Property HasSections As Boolean

    'BioShock Serialized [Array] FSkeletalMeshChunk | FStaticLODModel Chunks
    ReadOnly Property HasChunks As Boolean

    'BioShock Serialized [FByteBulkData] FSkeletalMeshChunk | FStaticLODModel Chunks
    ReadOnly Property HasRequiredBonesByteArray As Boolean

    'BioShock Serialized [Array] FSkeletalMeshChunk | FStaticLODModel Chunks
    ReadOnly Property HasRequiredBonesInt32Array As Boolean

    'BioShock Serialized | BX Decl
    ReadOnly Property HasUsage As Boolean
End Interface
End Namespace
