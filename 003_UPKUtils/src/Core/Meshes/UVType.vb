' Lists UV storage types, float or half, with Undefined as -1.
Namespace Core.Meshes
    Public Enum UVType
        Undefined = -1
        [Float] = 0
        Half = 1
    End Enum
End Namespace
