' Builds LayerElementColor nodes for export and reads the layer 0 colours back onto triangle
' vertices. The writers store RGBA as four doubles per colour via
' GeometryNodeHelper.GetDoubleArray. LoadColors regroups that flat array into four-value chunks
' and hands them to the helper's mapping logic.
Imports UPK.Utils.FBX.Properties

Namespace FBX.Objects.GeometryNodes

  Public Class LayerElementColorNode

    Public Shared Function CreateByVertice(vertexColors As IEnumerable(Of Core.FColor), index As Integer) As NodeRecord

      Dim colors As IEnumerable(Of Double) = Utils.FBX.Objects.GeometryNodes.GeometryNodeHelper.GetDoubleArray(vertexColors)

      Dim layerElementColor As New NodeRecord("LayerElementColor")
      ' The leading Int32 is the layer number that GetLayerElementNode matches when the file is
      ' read back.
      layerElementColor.AddInt32(index)
      layerElementColor.AddNode(NodeRecord.Create("Version").AddInt32(101))
      layerElementColor.AddNode(NodeRecord.Create("Name").AddString($"Color{index}"))
      layerElementColor.AddNode(NodeRecord.Create("MappingInformationType").AddString("ByVertice"))
      layerElementColor.AddNode(NodeRecord.Create("ReferenceInformationType").AddString("Direct"))
      layerElementColor.AddNode(NodeRecord.Create("Colors").AddDoubleArray(colors))

      Return layerElementColor

    End Function

    Public Shared Function CreateByPolygonVertex(vertexColors As IEnumerable(Of Core.FColor), colorIndices As IEnumerable(Of Integer), index As Integer) As NodeRecord
      Dim colors As IEnumerable(Of Double) = Utils.FBX.Objects.GeometryNodes.GeometryNodeHelper.GetDoubleArray(vertexColors)

      Dim layerElementColor As New NodeRecord("LayerElementColor")
      layerElementColor.AddInt32(index)
      layerElementColor.AddNode(NodeRecord.Create("Version").AddInt32(101))
      layerElementColor.AddNode(NodeRecord.Create("Name").AddString($"Color{index}"))
      layerElementColor.AddNode(NodeRecord.Create("MappingInformationType").AddString("ByPolygonVertex"))
      layerElementColor.AddNode(NodeRecord.Create("ReferenceInformationType").AddString("IndexToDirect"))
      layerElementColor.AddNode(NodeRecord.Create("Colors").AddDoubleArray(colors))
      ' ColorIndex maps each polygon vertex to an entry in Colors. LoadColors names this same
      ' array, so IndexToDirect layers can be resolved.
      layerElementColor.AddNode(NodeRecord.Create("ColorIndex").AddInt32Array(colorIndices))

      Return layerElementColor
    End Function

    Public Shared Sub LoadColors(geometryNode As NodeRecord, triangleVertices As IEnumerable(Of TriangleVertex))

      ' Only layer 0 is read. A missing layer or a missing Colors array leaves the vertices
      ' unchanged rather than throwing.
      Dim colorNodes As NodeRecord = Utils.FBX.Objects.GeometryNodes.GeometryNodeHelper.GetLayerElementNode(geometryNode, "LayerElementColor", 0)
      If colorNodes Is Nothing Then Exit Sub

      Dim colors As IEnumerable(Of Double) = colorNodes.GetNode("Colors")?.Properties?.OfType(Of DoubleArrayProperty)()?.FirstOrDefault()?._value
      If colors Is Nothing Then Exit Sub

      Dim valueList As New List(Of IEnumerable(Of Double))()
      ' Integer division drops an incomplete trailing colour, so 10 doubles give 2 colours. Values
      ' are passed on as stored, without scaling back by 255.
      For nr As Integer = 0 To colors.Count \ 4 - 1
        Dim color As Double() = colors.Skip(nr * 4).Take(4).ToArray()
        valueList.Add(color)
      Next

      Utils.FBX.Objects.GeometryNodes.GeometryNodeHelper.AddValuesToTriangleVertex(valueList, colorNodes, "ColorIndex", triangleVertices, Sub(x, y) x.SetColor(y))

    End Sub

  End Class

End Namespace
