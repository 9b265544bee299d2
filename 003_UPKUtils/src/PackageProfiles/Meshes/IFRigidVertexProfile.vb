' Rigid vertex layout: UV set count and whether a color follows.
Namespace PackageProfiles.Meshes
Public Interface IFRigidVertexProfile
    Inherits IProfile

    ReadOnly Property NumUVSets As Integer
    ReadOnly Property HasColor As Boolean

End Interface
End Namespace
