' Declares a skeletal mesh vertex with packed tangent, binormal and normal, plus its bone indices
' and weights. Its methods compute the position from the mesh origin and extension, read a UV set
' by index, read the color and set the bone indices and weights together.
Namespace Core.Meshes.Skeletals
    Public Interface IVertex

#Region "Properties"
        ReadOnly Property Tangent As FPackedNormal
        ReadOnly Property Binormal As FPackedNormal
        ReadOnly Property Normal As FPackedNormal
        ''' <summary>
        ''' Four bytes each; a weight of 255 is the full influence.
        ''' </summary>
        ReadOnly Property BoneIndices As Byte()
        ReadOnly Property BoneWeights As Byte()
#End Region

#Region "Methods"
        Function GetPos(meshOrigin As FVector, meshExtension As FVector) As FVector
        Function GetUV(index As Integer) As FMeshUVFloat
        Function GetColor() As FColor
        Sub SetBoneWeights(boneIndices() As Byte, boneWeights() As Byte)
#End Region

    End Interface
End Namespace
