Imports UPK.Utils.Core.Meshes

Namespace PackageProfiles.Meshes
''' <summary>
''' Default UV set count and vertex type, alongside flags for fields that a package may store
''' itself.
''' </summary>
Public Interface IFSkeletalMeshVertexBufferProfile
    Inherits IProfile

    ReadOnly Property DefaultNumUVSets As Integer
    ReadOnly Property DefaultVertexType As VertexType

    'Bioshock Serialized FByteBulkData
    ReadOnly Property HasNumUVSets As Boolean

    'Bioshock Serialized FByteBulkData
    ReadOnly Property HasbUsePackedPosition As Boolean

    'Bioshock Serialized FByteBulkData
    ReadOnly Property HasMeshOrigin As Boolean

    'Bioshock Serialized FByteBulkData
    ReadOnly Property HasMeshExtension As Boolean

    'Bioshock Serialized FByteBulkData
    ReadOnly Property HasUnknownFVectorArray As Boolean
    'Bioshock Serialized FByteBulkData
    ReadOnly Property HasInt32AfterUnknownFVectorArray As Boolean


    'BatmanVertexType = 0x100 ... batman only have: &H10, &H310 and &H1300, look like 010       (010		0000   ,	0011		0000  0000,  0001	00		00		00)
    ReadOnly Property HasBatmanVertexType As Boolean

    'PS3 Packages
    ReadOnly Property HasbUseFullPrecisionUVs As Boolean

    'Mesh is capable of using Packed Position!
    ReadOnly Property CanUsePackedPosition As Boolean
End Interface
End Namespace
