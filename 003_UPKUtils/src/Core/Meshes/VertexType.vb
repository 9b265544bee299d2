' Lists vertex layouts from Half at 0 to Soft at 7, with Undefined as -1.
Namespace Core.Meshes
    Public Enum VertexType
        Undefined = -1
        Half = 0
        [Float] = 1
        PackedHalf = 2
        PackedFloat = 3
        HalfPos32 = 4
        HalfPos48 = 5
        HalfPos64 = 6
        Soft = 7
    End Enum
End Namespace
