' Holds a mesh's geometry streams: positions, triangle indices, normals, UV channels keyed by
' index, section counts and bones. Another geometry set can be merged into it. Merging overwrites
' a stream only when the incoming one is non-null and non-empty, so partial data can be layered.
' UV channels merge key by key, replacing matching channels and keeping those the incoming data
' lacks.
Imports UPK.Utils.Core

Namespace Meshes
Public Class GeometryData
    Implements IGeometryData

    ''' <summary>
    ''' Stays Nothing until UVs is set or SetUV is first called, so the UVs getter can return
    ''' Nothing.
    ''' </summary>
    Private _uvs As Dictionary(Of Integer, IEnumerable(Of Core.Meshes.FMeshUVFloat))

    Public Property Bones As IEnumerable(Of IBone) Implements IGeometryData.Bones

    Public Property Vertices As IEnumerable(Of UPK.Utils.Core.FVector) Implements IGeometryData.Vertices

    Public Property TriangleIndices As IEnumerable(Of Integer) Implements IGeometryData.TriangleIndices

    Public Property Normals As IEnumerable(Of UPK.Utils.Core.FVector) Implements IGeometryData.Normals

    Public Property UVs As IReadOnlyDictionary(Of Integer, IEnumerable(Of UPK.Utils.Core.Meshes.FMeshUVFloat)) Implements IGeometryData.UVs
        Get

            Return _uvs
        End Get
        Set(value As IReadOnlyDictionary(Of Integer, IEnumerable(Of Core.Meshes.FMeshUVFloat)))
            ' Copies the pairs into a new dictionary, so later SetUV calls change this map and not
            ' the caller's; the UV sequences themselves are shared. Assigning Nothing makes
            ' ToDictionary throw.
            _uvs = value.ToDictionary(Function(x) x.Key, Function(x) x.Value)
        End Set
    End Property

    Public Property SectionTriangleCounts As IEnumerable(Of Integer) Implements IGeometryData.SectionTriangleCounts

    Public Property SectionVertexCounts As IEnumerable(Of Integer) Implements IGeometryData.SectionVertexCounts

    Public Sub MergeGeometry(value As IGeometryData) Implements IGeometryData.MergeGeometry
        If HasItems(value.Vertices) Then Vertices = value.Vertices
        If HasItems(value.TriangleIndices) Then TriangleIndices = value.TriangleIndices
        If HasItems(value.Normals) Then Normals = value.Normals
        If value.UVs IsNot Nothing Then
            For Each uv In value.UVs
                SetUV(uv.Key, uv.Value)
            Next
        End If
        If HasItems(value.SectionTriangleCounts) Then SectionTriangleCounts = value.SectionTriangleCounts
        If HasItems(value.SectionVertexCounts) Then SectionVertexCounts = value.SectionVertexCounts
        If HasItems(value.Bones) Then Bones = value.Bones
    End Sub

    ''' <summary>
    ''' Adds or replaces one UV channel and creates the map on first use.
    ''' </summary>
    Public Sub SetUV(index As Integer, values As IEnumerable(Of Core.Meshes.FMeshUVFloat))
        If _uvs Is Nothing Then
            _uvs = New Dictionary(Of Integer, IEnumerable(Of Core.Meshes.FMeshUVFloat))()
        End If
        If _uvs.ContainsKey(index) Then
            _uvs(index) = values
        Else
            _uvs.Add(index, values)
        End If
    End Sub
    Protected Function HasItems(Of TValue)(values As IEnumerable(Of TValue)) As Boolean
        Return values IsNot Nothing AndAlso values.Any()
    End Function
End Class
End Namespace
