' One switch selecting legacy Int32 fields for kDOP triangles.
Namespace PackageProfiles.Meshes
Public Interface IFkDOPTriangleProfile
    Inherits IProfile

    ReadOnly Property UseLegacyInt32 As Boolean
End Interface
End Namespace
