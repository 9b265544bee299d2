' One switch selecting legacy Int32 fields for kDOP tree nodes.
Namespace PackageProfiles.Meshes
Public Interface IFkDOPNodeProfile
    Inherits IProfile

    ReadOnly Property UseLegacyInt32 As Boolean
End Interface
End Namespace
