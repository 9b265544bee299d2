' One switch selecting 16-bit values for mesh edge records.
Namespace PackageProfiles.Meshes
Public Interface IFEdgeProfile
    Inherits IProfile

    ReadOnly Property HasInt16Values As Boolean
End Interface
End Namespace
