' Switches for GPU vertex layout: binormals present, and position ordering.
Namespace PackageProfiles.Meshes
Public Interface IFGPUVertProfile
    Inherits IProfile

    'Bioshock Skeletal Mesh
    ReadOnly Property HasBinormals As Boolean
    ReadOnly Property IsPosFirst As Boolean
End Interface
End Namespace
