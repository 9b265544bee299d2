' Declares mesh geometry that adds integer-keyed vertex bone weights, binormals, tangents and
' colors to IGeometryData. It merges other geometry, reads UVs per set and vertex, and lists
' edges. It also compares the bone weights of two vertices, validates against a maximum triangle
' index, finds bones whose positions differ from target bones, and morphs vertices by the mesh
' bones.
Imports UPK.Utils.Core
Imports UPK.Utils.Core.Meshes

Namespace Meshes
    Public Interface IExtendedGeometryData
        Inherits IGeometryData

#Region "Properties"
        Property VertexBoneWeights As IReadOnlyDictionary(Of Integer, IEnumerable(Of IWeighedVertex))
        ReadOnly Property Binormals As IEnumerable(Of FVector)
        ReadOnly Property Tangents As IEnumerable(Of FVector)
        ReadOnly Property VertexColors As IEnumerable(Of FColor)
#End Region

#Region "Methods"
        Overloads Sub MergeGeometry(value As IExtendedGeometryData)
        Function GetVertexUV(uvIndex As Integer, vertexIndex As Integer) As FMeshUVFloat
        Function GetUVs(uvIndex As Integer) As IEnumerable(Of FMeshUVFloat)
        Function GetEdges() As IEnumerable(Of FEdge)
        Function AreSameBoneWeights(vertexIndex1 As Integer, vertexIndex2 As Integer) As Boolean
        Sub Validate(sourceName As String, maxTriangleIndex As UInt32)
        Function GetBonePositionMismatch(targetBones As IEnumerable(Of IBone)) As IEnumerable(Of IBone)
        Sub MorphVertices(meshBones As IEnumerable(Of IBone))
        Sub PrintBones()

#End Region

    End Interface
End Namespace
