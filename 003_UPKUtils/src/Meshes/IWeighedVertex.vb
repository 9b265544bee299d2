' Declares one bone's influence on a vertex, with the bone name, the vertex index and the weight
' as a byte and as a double.
Namespace Meshes
    Public Interface IWeighedVertex

#Region "Properties"
        ReadOnly Property BoneName As String
        ReadOnly Property BoneWeightByte As Byte
        ReadOnly Property BoneWeightDouble As Double
        ReadOnly Property VertexIndex As Integer
#End Region
    End Interface
End Namespace
