' Mutable record pairing a vertex index with the weight a bone gives that vertex, exposed through
' IWeighedVertexAdapter.
Namespace Adapters.Objects.Meshes
Public Class WeighedVertexAdapter
    Implements IWeighedVertexAdapter
    Public Property VertexIndex As Integer Implements IWeighedVertexAdapter.VertexIndex

    Public Property BoneWeight As Double Implements IWeighedVertexAdapter.BoneWeight

End Class
End Namespace
