' Switches for an optional bone reference and two integer arrays in material-bone records.
Namespace PackageProfiles.Meshes
Public Interface IFMaterialBoneProfile
    Inherits IProfile

    ReadOnly Property HasBone As Boolean
    ReadOnly Property HasF1intArray As Boolean
    ReadOnly Property HasF2intArray As Boolean
End Interface
End Namespace
