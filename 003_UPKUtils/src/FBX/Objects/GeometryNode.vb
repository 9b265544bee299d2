Imports UPK.Utils.Core
Imports UPK.Utils.FBX.Objects.GeometryNodes
Imports UPK.Utils.FBX.Properties
Imports UPK.Utils.Meshes

Namespace FBX.Objects
    ''' <summary>
    ''' A "Geometry" mesh object: Vertices, PolygonVertexIndex and the LayerElement* children (see
    ''' GeometryNodes), plus the Layer records that list them.
    ''' </summary>
    <DebuggerDisplay("{IdString}")>
    Public Class GeometryNode
        Inherits NodeRecord
        Implements IGeometryNode

        Private ReadOnly _geometryName As String

        ''' <summary>
        ''' Wraps a record read from a file. The first Int64 property is the id (First throws if
        ''' there is none) and the first string holds the name.
        ''' </summary>
        Public Sub New(node As NodeRecord)
            MyBase.New(node)

            _Id = Properties.OfType(Of Int64Property).First()._value
            _geometryName = Properties.OfType(Of StringProperty).FirstOrDefault()?.Value1
        End Sub

        ''' <summary>
        ''' Starts a new mesh record; SetGeometry adds its content.
        ''' </summary>
        Public Sub New(objectName As String, geometryId As Long)
            MyBase.New("Geometry")

            _Id = geometryId
            _geometryName = objectName

            AddInt64(geometryId)
            AddString(objectName, "Geometry")
            AddString("Mesh")
            AddNode(Create("GeometryVersion").AddInt32(124))
        End Sub

        Public ReadOnly Property Id As Long Implements IGeometryNode.Id

        ''' <summary>
        ''' The name of the linked model when there is one, else the geometry's own name.
        ''' </summary>
        Public ReadOnly Property MeshName As String Implements IGeometryNode.MeshName
            Get
                Return If(Model?.ModelName, _geometryName)
            End Get
        End Property

        Public Property Deformer As DeformerNode

        Public Property Model As ModelNode

        ''' <summary>
        ''' The pose found from the root of the model's hierarchy (the bind pose usually holds the
        ''' root and the bones, not the mesh model). Nothing without a model or pose.
        ''' </summary>
        Public Function GetPoseNode() As PoseNode
            Return Model?.Root.GetPoseNode()
        End Function

        ''' <summary>
        ''' Writes the mesh. realVertices are the merged control points and indices maps each
        ''' source vertex to its merged one; the per-corner layers (normals, binormals, tangents,
        ''' UVs, colors) take the values of each corner's source vertex, so merging positions
        ''' loses none of them. Triangles are taken in section order, one material per section.
        ''' </summary>
        Public Sub SetGeometry(vertices As IExtendedGeometryData, realVertices As IEnumerable(Of FVector), indices As IEnumerable(Of Integer))
            Dim sourceIndices As Integer() = vertices.TriangleIndices.ToArray()
            Dim vertexMap As Integer() = indices.ToArray()

            AddNode(VerticesNode.Create(realVertices))
            AddNode(PolygonVertexIndexNode.Create(sourceIndices.Select(Function(x) vertexMap(x)).ToArray()))

            ' Names of the elements listed in layer 0.
            Dim layerElements As New List(Of String)

            If vertices.Normals IsNot Nothing AndAlso vertices.Normals.Any() Then
                Dim normals As FVector() = vertices.Normals.ToArray()
                AddNode(LayerElementNormalNode.CreateByPolygonVertex("LayerElementNormal", "Normals", sourceIndices.Select(Function(x) normals(x)).ToArray()))
                layerElements.Add("LayerElementNormal")
            End If

            If vertices.Binormals IsNot Nothing AndAlso vertices.Binormals.Any() Then
                Dim binormals As FVector() = vertices.Binormals.ToArray()
                AddNode(LayerElementNormalNode.CreateByPolygonVertex("LayerElementBinormal", "Binormals", sourceIndices.Select(Function(x) binormals(x)).ToArray()))
                layerElements.Add("LayerElementBinormal")
            End If

            If vertices.Tangents IsNot Nothing AndAlso vertices.Tangents.Any() Then
                Dim tangents As FVector() = vertices.Tangents.ToArray()
                AddNode(LayerElementNormalNode.CreateByPolygonVertex("LayerElementTangent", "Tangents", sourceIndices.Select(Function(x) tangents(x)).ToArray()))
                layerElements.Add("LayerElementTangent")
            End If

            ' Section s holds SectionTriangleCounts(s) triangles, after those of the earlier
            ' sections, and uses material s.
            Dim sectionTriangleCounts As Integer() = vertices.SectionTriangleCounts.ToArray()
            Dim materialIndices As Integer() = sectionTriangleCounts.SelectMany(Function(count, section) Enumerable.Repeat(section, count)).ToArray()
            AddNode(LayerElementMaterialNode.Create(sectionTriangleCounts.Length, materialIndices))
            layerElements.Add("LayerElementMaterial")

            If vertices.VertexColors IsNot Nothing AndAlso vertices.VertexColors.Any() Then
                AddNode(LayerElementColorNode.CreateByPolygonVertex(vertices.VertexColors.ToArray(), sourceIndices, 0))
                layerElements.Add("LayerElementColor")
            End If

            Dim uvIndices As Integer() = New Integer() {}
            If vertices.UVs IsNot Nothing Then
                uvIndices = vertices.UVs.Keys.OrderBy(Function(x) x).ToArray()
                For Each uvIndex In uvIndices
                    AddNode(LayerElementUVNode.CreateByPolygonVertex(uvIndex, vertices.UVs(uvIndex).ToArray(), sourceIndices, uvIndex))
                Next
            End If

            ' Layer 0 lists every element and the first UV set; each further UV set gets a layer of
            ' its own.
            Dim layer0 = CreateLayer(0, layerElements, 0)
            If uvIndices.Any() Then
                layer0.AddNode(CreateLayerElement("LayerElementUV", uvIndices(0)))
            End If
            AddNode(layer0)

            For i As Integer = 1 To uvIndices.Length - 1
                AddNode(CreateLayer(i, {"LayerElementUV"}, uvIndices(i)))
            Next
        End Sub

        ''' <summary>
        ''' Builds the engine geometry. Each control point is split into one vertex per distinct
        ''' set of corner attributes (see FBXVertex.GetUE3Vertices); vertices and triangles are
        ''' ordered by section, the section being the FBX material index. Weights are given by FBX
        ''' control point index; vertex and weight summaries count the control points.
        ''' </summary>
        Public Function GetGeometry(weighedVertices As IEnumerable(Of IWeighedVertex), bones As IEnumerable(Of IBone), hasWeighedVertices As Boolean) As FBXImportResult
            Dim fbxVertices = VerticesNode.GetVertices(Me)
            Dim materialIndices = LayerElementMaterialNode.GetIndices(Me)
            Dim triangleVertices As TriangleVertex() = PolygonVertexIndexNode.GetTriangleVertices(Me, fbxVertices, materialIndices).ToArray()

            ' Normals and tangents are required: corners are compared on them.
            LayerElementNormalNode.LoadNormals(Me, "LayerElementNormal", "Normals", triangleVertices, Sub(x, y) x.SetNormal(y), True)
            LayerElementNormalNode.LoadNormals(Me, "LayerElementBinormal", "Binormals", triangleVertices, Sub(x, y) x.SetBinormal(y), False)
            LayerElementNormalNode.LoadNormals(Me, "LayerElementTangent", "Tangents", triangleVertices, Sub(x, y) x.SetTangent(y), True)
            LayerElementUVNode.LoadUVs(Me, triangleVertices)
            LayerElementColorNode.LoadColors(Me, triangleVertices)

            ' weights
            Dim weightsByVertex = weighedVertices.GroupBy(Function(x) x.VertexIndex).ToDictionary(Function(x) x.Key, Function(x) x.ToArray())
            Dim vertexWeights As New List(Of VertexWeightSummary)
            Dim weightlessVertexCount As Integer = 0
            For Each vertex In fbxVertices
                Dim weights As IWeighedVertex() = Nothing
                If weightsByVertex.TryGetValue(vertex.FBXIndex, weights) Then
                    vertex.AddWeights(weights)
                    vertexWeights.Add(New VertexWeightSummary(weights.Length, weights.Sum(Function(x) x.BoneWeightDouble)))
                Else
                    weightlessVertexCount += 1
                End If
            Next

            ' engine vertices, grouped by section (OrderBy keeps the control point order inside a
            ' section); Index must be set before the weights are collected
            Dim ue3Vertices As UE3Vertex() = fbxVertices.SelectMany(Function(x) x.GetUE3Vertices()).OrderBy(Function(x) x.Section).ToArray()
            For i As Integer = 0 To ue3Vertices.Length - 1
                ue3Vertices(i).Index = i
            Next

            ' triangles by section; a material without triangles gives an empty section
            Dim sectionCount As Integer = triangleVertices.Max(Function(x) x.Section) + 1
            Dim triangleIndices As New List(Of Integer)
            Dim sectionTriangleCounts As New List(Of Integer)
            Dim sectionVertexCounts As New List(Of Integer)
            For section As Integer = 0 To sectionCount - 1
                Dim triangleCount As Integer = 0
                For corner As Integer = 0 To triangleVertices.Length - 3 Step 3
                    If triangleVertices(corner).Section = section Then
                        triangleIndices.Add(triangleVertices(corner).UE3Vertex.Index)
                        triangleIndices.Add(triangleVertices(corner + 1).UE3Vertex.Index)
                        triangleIndices.Add(triangleVertices(corner + 2).UE3Vertex.Index)
                        triangleCount += 1
                    End If
                Next
                sectionTriangleCounts.Add(triangleCount)
                Dim sectionIndex As Integer = section
                sectionVertexCounts.Add(ue3Vertices.Count(Function(x) x.Section = sectionIndex))
            Next

            Dim vertexBoneWeights As New Dictionary(Of Integer, IEnumerable(Of IWeighedVertex))
            For Each engineVertex In ue3Vertices
                Dim weights = engineVertex.GetWeighedVertices()
                If weights.Any() Then
                    vertexBoneWeights.Add(engineVertex.Index, weights)
                End If
            Next

            ' Missing binormals read as zero vectors and missing colors as grey (see VectorBase
            ' and VertexColor).
            Dim data As New ExtendedGeometryData With {
                .Bones = bones,
                .Vertices = ue3Vertices.Select(Function(x) x.ToVector()).ToArray(),
                .TriangleIndices = triangleIndices,
                .Normals = ue3Vertices.Select(Function(x) x.Normal.ToVector()).ToArray(),
                .Binormals = ue3Vertices.Select(Function(x) If(x.Binormal, New Normal(Nothing)).ToVector()).ToArray(),
                .Tangents = ue3Vertices.Select(Function(x) x.Tangent.ToVector()).ToArray(),
                .VertexColors = ue3Vertices.Select(Function(x) If(x.Color, New VertexColor(Nothing)).ToFColor()).ToArray(),
                .SectionTriangleCounts = sectionTriangleCounts,
                .SectionVertexCounts = sectionVertexCounts,
                .VertexBoneWeights = vertexBoneWeights
            }

            ' UV sets, a vertex without the set getting a default UV
            Dim uvIndices = triangleVertices.SelectMany(Function(x) x.UVs.Keys).Distinct().OrderBy(Function(x) x).ToArray()
            For Each uvIndex In uvIndices
                data.SetUV(uvIndex, ue3Vertices.Select(Function(x) If(x.UVs.ContainsKey(uvIndex), x.UVs(uvIndex), New UV(Nothing)).ToFMeshUVFloat()).ToArray())
            Next

            Return New FBXImportResult(data, vertexWeights, weightlessVertexCount, hasWeighedVertices)
        End Function

        Private Shared Function CreateLayer(layerIndex As Integer, layerElementNames As IEnumerable(Of String), typedIndex As Integer) As NodeRecord
            Dim layer As New NodeRecord("Layer")
            layer.AddInt32(layerIndex)
            layer.AddNode(Create("Version").AddInt32(100))
            For Each layerElementName In layerElementNames
                layer.AddNode(CreateLayerElement(layerElementName, typedIndex))
            Next

            Return layer
        End Function

        Private Shared Function CreateLayerElement(layerElementName As String, typedIndex As Integer) As NodeRecord
            Dim layerElement As New NodeRecord("LayerElement")
            layerElement.AddNode(Create("Type").AddString(layerElementName))
            layerElement.AddNode(Create("TypedIndex").AddInt32(typedIndex))

            Return layerElement
        End Function

    End Class
End Namespace
