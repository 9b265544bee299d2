' Extends the base mesh geometry with binormals, tangents, vertex colours and per-vertex bone
' weights, and adds operations that work across the whole mesh. Incoming geometry can be layered
' onto this one, checked for the data later steps need, split into shared or boundary edges, or
' deformed from this skeleton's pose to another's. Vertices, Bones, TriangleIndices, Normals and
' UVs come from the base class and act as shared state here. TriangleIndices is always read as
' consecutive triples, one per triangle.
Imports UPK.Utils.Core

Namespace Meshes
Public Class ExtendedGeometryData
    Inherits GeometryData
    Implements IExtendedGeometryData

    ''' <summary>
    ''' Base fields are merged first. Each extended collection is then replaced only when the
    ''' incoming one has items, so an empty or missing collection in value keeps the current data
    ''' rather than clearing it.
    ''' </summary>
    Public Overloads Sub MergeGeometry(value As IExtendedGeometryData) Implements IExtendedGeometryData.MergeGeometry

        MyBase.MergeGeometry(value)

        If HasItems(value.Binormals) Then
            Binormals = value.Binormals
        End If

        If HasItems(value.Tangents) Then
            Tangents = value.Tangents
        End If

        If HasItems(value.VertexColors) Then
            VertexColors = value.VertexColors
        End If

        If HasItems(value.VertexBoneWeights) Then
            VertexBoneWeights = value.VertexBoneWeights
        End If

    End Sub

    ''' <summary>
    ''' Looks up each of this mesh's bones in targetbones by name and collects the target bone
    ''' whenever IsPositionMatch reports a difference. Bones with no same-named target are skipped,
    ''' and the returned items are the target's instances, not this mesh's.
    ''' </summary>
    Public Function GetBonePositionMismatch(targetbones As IEnumerable(Of IBone)) As IEnumerable(Of IBone) Implements IExtendedGeometryData.GetBonePositionMismatch
        Dim result As New List(Of IBone)
        For Each bone In Bones
            Dim targetBone = targetbones.FirstOrDefault(Function(x) x.Name = bone.Name)
            If targetBone IsNot Nothing AndAlso Not bone.IsPositionMatch(targetBone) Then
                result.Add(targetBone)
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Checks run in a fixed order and the first missing or empty collection throws, so a mesh
    ''' lacking both normals and UVs reports only the normals.
    ''' </summary>
    Public Sub Validate(sourceName As String, maxTriangleIndex As UInt32) Implements IExtendedGeometryData.Validate

        If SectionTriangleCounts Is Nothing OrElse SectionTriangleCounts.Count = 0 Then
            Throw New NotSupportedException($"{sourceName} has no materials")
        End If

        If Vertices Is Nothing OrElse Vertices.Count = 0 Then
            Throw New NotSupportedException($"{sourceName} has no vertices")
        End If

        If TriangleIndices Is Nothing OrElse TriangleIndices.Count = 0 Then
            Throw New NotSupportedException($"{sourceName} has no triangles")
        End If

        If Normals Is Nothing OrElse Normals.Count = 0 Then
            Throw New NotSupportedException($"{sourceName} has no normals")
        End If

        If Binormals Is Nothing OrElse Binormals.Count = 0 Then
            Throw New NotSupportedException($"{sourceName} has no binormals")
        End If

        If Tangents Is Nothing OrElse Tangents.Count = 0 Then
            Throw New NotSupportedException($"{sourceName} has no tangents")
        End If

        If UVs Is Nothing OrElse UVs.Count = 0 Then
            Throw New NotSupportedException($"{sourceName} has no UV sets")
        End If

        ' For example, with maxTriangleIndex 1000 a largest index of 1200 is rejected, while an
        ' index equal to the limit passes.
        Dim maxTri = TriangleIndices.Max

        If maxTri > maxTriangleIndex Then
            Throw New NotSupportedException(
                String.Format("{0} max triangle index is {1}, max supported triangle index is {2}.",
                    sourceName,
                    maxTri,
                    maxTriangleIndex
                ) &
                Environment.NewLine &
                "The imported mesh has too many vertices/faces."
            )
        End If

    End Sub

    ''' <summary>
    ''' Prints each bone with its parent's position in the Bones order, or -1 for a root; IndexOf
    ''' also gives -1 when the parent is not in the list.
    ''' </summary>
    Public Sub PrintBones() Implements IExtendedGeometryData.PrintBones
        Dim bonelist As List(Of IBone) = Bones.ToList
        For Each bone In bonelist

            Dim parentIndex = -1
            If bone.Parent IsNot Nothing Then
                parentIndex = bonelist.IndexOf(bone.Parent)
            End If

            bone.Print(parentIndex)
        Next
    End Sub


    ''' <summary>
    ''' Builds three directed half-edges per triangle, then pairs each unmatched half-edge with the
    ''' first later unmatched one that IsMatch accepts. A pair becomes one shared edge and a
    ''' leftover becomes a single-sided edge. For triangles (0,1,2) and (2,1,3), half-edges 1→2 and
    ''' 2→1 pair up, giving five edges from six half-edges. The pairing is quadratic in the triangle
    ''' count.
    ''' </summary>
    Public Function GetEdges() As IEnumerable(Of Utils.Core.Meshes.FEdge) Implements IExtendedGeometryData.GetEdges

        Dim results As New List(Of Utils.Core.Meshes.FEdge)
        Dim halfEdges As New List(Of HalfEdge)

        ' Integer division drops any trailing indices that don't form a full triangle.
        For faceIndex = 0 To (TriangleIndices.Count \ 3) - 1
            Dim vert0 = TriangleIndices(faceIndex * 3)
            Dim vert1 = TriangleIndices(faceIndex * 3 + 1)
            Dim vert2 = TriangleIndices(faceIndex * 3 + 2)
            halfEdges.Add(New HalfEdge(faceIndex, vert0, vert1, Vertices))
            halfEdges.Add(New HalfEdge(faceIndex, vert1, vert2, Vertices))
            halfEdges.Add(New HalfEdge(faceIndex, vert2, vert0, Vertices))
        Next

        For i = 0 To halfEdges.Count - 1
            Dim e1 = halfEdges(i)
            If e1.HasMatch Then
                Continue For
            End If

            For j = i + 1 To halfEdges.Count - 1
                Dim e2 = halfEdges(j)
                If e2.HasMatch Then
                    Continue For
                End If

                ' IsMatch also accepts equal positions with different indices, so vertices split
                ' at UV seams still produce one shared edge.
                If e1.IsMatch(e2) Then
                    e1.HasMatch = True
                    e2.HasMatch = True
                    results.Add(Utils.Core.Meshes.FEdge.FromHalfEdges(e1, e2))
                    Exit For
                End If
            Next

            If Not e1.HasMatch Then
                results.Add(Utils.Core.Meshes.FEdge.FromHalfEdge(e1))
            End If
        Next

        Return results

    End Function

    ''' <summary>
    ''' An out-of-range channel or vertex returns a default UV instead of throwing. Because the
    ''' check compares against the key count, channel keys are expected to run from 0 to Count-1.
    ''' </summary>
    Public Function GetVertexUV(uvIndex As Integer, vertexIndex As Integer) As Core.Meshes.FMeshUVFloat Implements IExtendedGeometryData.GetVertexUV
        If uvIndex >= UVs.Keys.Count Then
            Return New Core.Meshes.FMeshUVFloat()
        End If

        If vertexIndex >= UVs(uvIndex).Count Then
            Return New Core.Meshes.FMeshUVFloat()
        End If

        Return UVs(uvIndex)(vertexIndex)
    End Function

    ''' <summary>
    ''' An unknown channel yields one default UV per vertex, so the result always lines up with
    ''' Vertices.
    ''' </summary>
    Public Function GetUVs(uvIndex As Integer) As IEnumerable(Of Core.Meshes.FMeshUVFloat) Implements IExtendedGeometryData.GetUVs
        If uvIndex >= UVs.Keys.Count Then
            Dim x As New List(Of Core.Meshes.FMeshUVFloat)
            For i = 0 To Vertices.Count - 1
                x.Add(New Core.Meshes.FMeshUVFloat)
            Next
            Return x.ToList
        End If

        Return UVs(uvIndex)
    End Function

    ''' <summary>
    ''' For each weighted bone name found in both this skeleton and meshBones, builds a matrix that
    ''' carries points from this bone's pose to the other bone's pose. Each influenced vertex is
    ''' then moved toward its transformed position in proportion to its weight. Bones found on only
    ''' one side, or whose own matrix cannot be inverted, leave their vertices unchanged.
    ''' </summary>
    Public Sub MorphVertices(meshBones As IEnumerable(Of IBone)) Implements IExtendedGeometryData.MorphVertices
        Dim weighedVertices = VertexBoneWeights _
            .SelectMany(Function(x As KeyValuePair(Of Integer, IEnumerable(Of IWeighedVertex))) x.Value) _
            .ToArray

        Dim groupByBoneName As Dictionary(Of String, IWeighedVertex()) = weighedVertices _
            .GroupBy(Function(x) x.BoneName) _
            .ToDictionary(Function(x) x.Key, Function(y) y.ToArray)

        For Each item In groupByBoneName
            Dim boneA = Bones.FirstOrDefault(Function(x) x.Name = item.Key)
            Dim boneB = meshBones.FirstOrDefault(Function(x) x.Name = item.Key)
            Dim iboneMatrix As System.Numerics.Matrix4x4
            If boneA IsNot Nothing AndAlso boneB IsNot Nothing _
               AndAlso System.Numerics.Matrix4x4.Invert(boneA.GetFBXTransformMatrix, iboneMatrix) Then
                Dim bonematrix = boneB.GetFBXTransformMatrix
                ' Under the row-vector convention of System.Numerics, the inverse applies first
                ' and brings a point into this bone's space; bonematrix then places it by the
                ' other bone.
                Dim rigging = System.Numerics.Matrix4x4.Multiply(iboneMatrix, bonematrix)

                For Each vertexInfluence In item.Value
                    Dim original = Vertices(vertexInfluence.VertexIndex)
                    ' Y is negated going in and again coming out, matching the Y flip bones apply
                    ' when building their FBX matrices.
                    Dim target = System.Numerics.Matrix4x4.Multiply(
                        System.Numerics.Matrix4x4.CreateTranslation(original.X, -original.Y, original.Z),
                        rigging
                    )

                    Dim targetOffset = New FVector(target.Translation.X, -target.Translation.Y, target.Translation.Z) - original
                    ' Only the weighted fraction of the offset is applied: a weight byte of 128
                    ' gives about 0.502, which moves the vertex roughly halfway.
                    Dim adjust As FVector = targetOffset * CSng(vertexInfluence.BoneWeightDouble)
                    original.X += adjust.X
                    original.Y += adjust.Y
                    original.Z += adjust.Z

                Next vertexInfluence
            End If

        Next item

    End Sub

    Public Property Binormals As IEnumerable(Of FVector) Implements IExtendedGeometryData.Binormals
    Public Property Tangents As IEnumerable(Of FVector) Implements IExtendedGeometryData.Tangents
    Public Property VertexColors As IEnumerable(Of FColor) Implements IExtendedGeometryData.VertexColors

    Public Property VertexBoneWeights As IReadOnlyDictionary(Of Integer, IEnumerable(Of IWeighedVertex)) Implements IExtendedGeometryData.VertexBoneWeights

    ''' <summary>
    ''' Two vertices count as equal when neither has weights, or when both have the same number of
    ''' entries and every bone named on the left appears on the right with the same byte weight.
    ''' Entry order is ignored. A missing weight table treats all vertices as equal.
    ''' </summary>
    Public Function AreSameBoneWeights(vertexIndex1 As Integer, vertexIndex2 As Integer) As Boolean Implements IExtendedGeometryData.AreSameBoneWeights
        If VertexBoneWeights Is Nothing Then
            Return True
        End If

        Dim hasBoneInfoLeft As Boolean = VertexBoneWeights.ContainsKey(vertexIndex1)
        Dim hasBoneInfoRight As Boolean = VertexBoneWeights.ContainsKey(vertexIndex2)

        If Not hasBoneInfoLeft AndAlso Not hasBoneInfoRight Then
            Return True
        End If

        If hasBoneInfoLeft <> hasBoneInfoRight Then
            Return False
        End If

        Dim left As IEnumerable(Of IWeighedVertex) = VertexBoneWeights(vertexIndex1)
        Dim right As IEnumerable(Of IWeighedVertex) = VertexBoneWeights(vertexIndex2)

        If left.Count <> right.Count Then
            Return False
        End If

        For i = 0 To left.Count - 1
            Dim l As IWeighedVertex = left(i)
            Dim r As IWeighedVertex = right.FirstOrDefault(Function(x) x.BoneName = l.BoneName)
            If r Is Nothing Then
                Return False
            End If
            If r.BoneWeightByte <> l.BoneWeightByte Then
                Return False
            End If
        Next

        Return True
    End Function

End Class
End Namespace
