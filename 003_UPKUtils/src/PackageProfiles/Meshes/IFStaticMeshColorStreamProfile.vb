' Marker profile with no members beyond IProfile's support check and comparison.
Namespace PackageProfiles.Meshes
Public Interface IFStaticMeshColorStreamProfile
    Inherits IProfile

End Interface
End Namespace
