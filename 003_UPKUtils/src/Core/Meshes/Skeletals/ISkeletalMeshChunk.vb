' Declares a skeletal mesh chunk that exposes its bone indices as Int16 items.
Namespace Core.Meshes.Skeletals
    Public Interface ISkeletalMeshChunk

#Region "Properties"
        ReadOnly Property BoneIndices As IEnumerable(Of Int16ArrayItem)
#End Region

    End Interface
End Namespace
