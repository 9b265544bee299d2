' Modes for accessing texture data: read only, inject or import. ReadOnly is bracketed because it
' is a Visual Basic keyword.
Namespace Adapters.Objects.Textures
    Public Enum AccessMode
        [ReadOnly]
        Inject
        Import
    End Enum
End Namespace
