' Declares a half edge by its face index and two vertex indices.
Namespace Meshes
    Public Interface IHalfEdge
        ReadOnly Property FaceIndex As Integer
        ReadOnly Property VertexIndex1 As Integer
        ReadOnly Property VertexIndex2 As Integer
    End Interface
End Namespace
