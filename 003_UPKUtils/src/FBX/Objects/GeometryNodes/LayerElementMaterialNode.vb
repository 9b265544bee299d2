' Writes and reads the material layer that assigns a material index to each polygon. Create picks
' the compact AllSame form when there is at most one material. GetIndices expands either stored
' form back into one index per triangle, and throws NotSupportedException when the layer or its
' data is absent.
Imports UPK.Utils.FBX.Objects.GeometryNodes
Imports UPK.Utils.FBX.Properties

Namespace FBX.Objects.GeometryNodes

  Public Class LayerElementMaterialNode

    Public Shared Function Create(materialCount As Integer, indices As IEnumerable(Of Integer)) As NodeRecord
      Dim layerElementMaterial As New NodeRecord("LayerElementMaterial")
      layerElementMaterial.AddInt32(0)
      layerElementMaterial.AddNode(NodeRecord.Create("Version").AddInt32(101))
      layerElementMaterial.AddNode(NodeRecord.Create("Name").AddString(""))
      ' With one material or none, a single index 0 covers the whole mesh, so the per-polygon
      ' indices are not written.
      If materialCount > 1 Then
        layerElementMaterial.AddNode(NodeRecord.Create("MappingInformationType").AddString("ByPolygon"))
        layerElementMaterial.AddNode(NodeRecord.Create("ReferenceInformationType").AddString("IndexToDirect"))
        layerElementMaterial.AddNode(NodeRecord.Create("Materials").AddInt32Array(indices))
      Else
        layerElementMaterial.AddNode(NodeRecord.Create("MappingInformationType").AddString("AllSame"))
        layerElementMaterial.AddNode(NodeRecord.Create("ReferenceInformationType").AddString("IndexToDirect"))
        layerElementMaterial.AddNode(NodeRecord.Create("Materials").AddInt32Array({0}))
      End If
      Return layerElementMaterial
    End Function

    Public Shared Function GetIndices(geometryNode As NodeRecord) As IEnumerable(Of Integer)
      Dim layerElementMaterialNode As NodeRecord = GeometryNodeHelper.GetLayerElementNode(geometryNode, "LayerElementMaterial", 0)
      If layerElementMaterialNode Is Nothing Then Throw New NotSupportedException("FBX file contains no materials")

      Dim mappingInfoType As String = GeometryNodeHelper.GetMappingInformationType(layerElementMaterialNode)
      Dim refInfoType As String = GeometryNodeHelper.GetReferenceInformationType(layerElementMaterialNode)
      If mappingInfoType = "AllSame" AndAlso refInfoType = "IndexToDirect" Then
        ' Only one material; assigned to all triangles
        Dim valueCount As Integer? = geometryNode.GetNode("PolygonVertexIndex")?.Properties.OfType(Of Int32ArrayProperty)()?.FirstOrDefault()?._value?.Count
        If valueCount Is Nothing Then Throw New NotSupportedException("FBX file contains no materials")

        ' Assumes every polygon is a triangle: 12 entries in PolygonVertexIndex give 4 triangles,
        ' each assigned material 0.
        Dim triangleCount As Integer = valueCount.Value \ 3
        Return Enumerable.Repeat(0, triangleCount).ToArray()
      ElseIf mappingInfoType = "ByPolygon" AndAlso refInfoType = "IndexToDirect" Then
        ' Polygon materials
        Dim indexList As IEnumerable(Of Integer) = layerElementMaterialNode.GetNode("Materials")?.Properties?.OfType(Of Int32ArrayProperty)()?.FirstOrDefault()?._value
        If indexList Is Nothing Then Throw New NotSupportedException("FBX file contains no materials")
        ' The stored array is returned as is, one entry per polygon.
        Return indexList
      Else
        GeometryNodeHelper.ThrowUnsupportedReferenceInformationType("LayerElementMaterial", mappingInfoType, refInfoType)
      End If

      ' Visual Basic cannot tell that the helper call above always throws, so this throw closes
      ' that path; the other branches return.
      Throw New NotSupportedException("FBX file contains no materials")

    End Function

  End Class

End Namespace
