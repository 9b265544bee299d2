' Lists normal storage types, packed or float, with Undefined as -1.
Namespace Core.Meshes
    Public Enum NormalType
        Undefined = -1
        Packed = 0
        [Float] = 1
    End Enum
End Namespace
