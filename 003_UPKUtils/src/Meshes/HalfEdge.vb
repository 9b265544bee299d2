' Represents one directed edge of a triangle and decides whether two such edges are the same mesh
' edge, which GetEdges uses to pair triangles. Each instance keeps the shared vertex list so that
' positions can be compared when indices differ.
Namespace Meshes

Public Class HalfEdge
   Implements IHalfEdge

   Private ReadOnly _vertices As IEnumerable(Of Core.FVector)

   Public Sub New(faceIndex As Integer, vertexIndex1 As Integer, vertexIndex2 As Integer, vertices As IEnumerable(Of Core.FVector))

      _vertices = vertices
      _FaceIndex = faceIndex
      _VertexIndex1 = vertexIndex1
      _VertexIndex2 = vertexIndex2

   End Sub

   Public ReadOnly Property FaceIndex As Integer Implements IHalfEdge.FaceIndex
   Public ReadOnly Property VertexIndex1 As Integer Implements IHalfEdge.VertexIndex1
   Public ReadOnly Property VertexIndex2 As Integer Implements IHalfEdge.VertexIndex2
   Public Property HasMatch As Boolean

   Public ReadOnly Property Vertex1 As Core.FVector
      Get
         Return _vertices(VertexIndex1)
      End Get
   End Property

   Public ReadOnly Property Vertex2 As Core.FVector
      Get
         Return _vertices(VertexIndex2)
      End Get
   End Property

   ''' <summary>
   ''' First rejects the match if this edge is already matched or both edges share a face. It then
   ''' accepts equal index pairs in either direction, and finally falls back to comparing vertex
   ''' positions, again in either direction.
   ''' </summary>
   Public Function IsMatch(other As HalfEdge) As Boolean
      If HasMatch Then
         Return False
      End If

      If other.FaceIndex = FaceIndex Then
         Return False
      End If

      If VertexIndex1 = other.VertexIndex1 AndAlso VertexIndex2 = other.VertexIndex2 _
         OrElse VertexIndex1 = other.VertexIndex2 AndAlso VertexIndex2 = other.VertexIndex1 Then
         Return True
      End If

      Return Vertex1.Equals(other.Vertex1) AndAlso Vertex2.Equals(other.Vertex2) _
         OrElse Vertex1.Equals(other.Vertex2) AndAlso Vertex2.Equals(other.Vertex1)

   End Function

End Class
End Namespace
