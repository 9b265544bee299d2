' Switches for skeletal mesh section fields: 16-bit triangle count, an unknown byte, flags.
Namespace PackageProfiles.Meshes
Public Interface IFSkelMeshSectionProfile
    Inherits IProfile

    ReadOnly Property HasNumTrianglesUInt16 As Boolean
    ReadOnly Property HasUnknownByte As Boolean
    ReadOnly Property HasByteFlagAfterUnknownByte As Boolean
    ReadOnly Property HasUnknownIntFlag As Boolean
End Interface
End Namespace
