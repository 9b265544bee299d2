' Soft vertex layout: UV set count, optional color, and separate influence index and weight
' arrays.
Namespace PackageProfiles.Meshes
Public Interface IFSoftVertexProfile
    Inherits IProfile

    ReadOnly Property NumUVSets As Integer
    ReadOnly Property HasColor As Boolean

    'ISTRA
    ReadOnly Property HasSeparateInfluenceIndexAndWeightArrays As Boolean

End Interface
End Namespace
