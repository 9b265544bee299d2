' Switches for a mesh bone record: field order, flags, child count and an extra Int32.
Namespace PackageProfiles.Meshes
Public Interface IFMeshBoneProfile
    Inherits IProfile

    ReadOnly Property HasBonePosFirst As Boolean
    ReadOnly Property HasFlags As Boolean
    ReadOnly Property HasNumChildren As Boolean
    ReadOnly Property HasUnknownInt32 As Boolean

End Interface
End Namespace
