' Two switches for a joint position record: a length field and a size field.
Namespace PackageProfiles.Meshes
Public Interface IVJointPosProfile
    Inherits IProfile

    ReadOnly Property HasLenght As Boolean
    ReadOnly Property HasSize As Boolean
End Interface
End Namespace
