' One switch for an extra Int32 in mesh index buffers.
Namespace PackageProfiles.Meshes
Public Interface IFIndexBufferProfile
    Inherits IProfile

    ReadOnly Property HasUnknownInt32 As Boolean
End Interface
End Namespace
