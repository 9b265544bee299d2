' Writes and reads LayerElementUV nodes, storing each UV as a U, V pair of doubles with V flipped
' on write. LoadUVs walks every UV layer rather than only layer 0. It uses each layer's number as
' the UV channel on the triangle vertices, and requires at least one layer with data.
Option Explicit On
Option Strict On

Imports UPK.Utils.Core
Imports UPK.Utils.Core.Meshes
Imports UPK.Utils.FBX.Properties

Namespace FBX.Objects.GeometryNodes

  Public Class LayerElementUVNode


    Public Shared Function CreateByVertice(index As Integer, uvs As IEnumerable(Of FMeshUVFloat), uvIndex As Integer) As NodeRecord

      Dim uvList As New List(Of Double)()
      For Each uv In uvs
        uvList.Add(uv.U)
        ' V is stored as 1 - V, so V = 0.25 is written as 0.75. LoadUVs passes the stored pairs on
        ' without reversing this.
        uvList.Add(1 - uv.V)
      Next

      Dim layerElementUV As New NodeRecord("LayerElementUV")
      ' index becomes the layer number that LoadUVs later uses as the UV channel; uvIndex only
      ' feeds the Name.
      layerElementUV.AddInt32(index)
      layerElementUV.AddNode(NodeRecord.Create("Version").AddInt32(101))
      layerElementUV.AddNode(NodeRecord.Create("Name").AddString($"UV{uvIndex}"))
      layerElementUV.AddNode(NodeRecord.Create("MappingInformationType").AddString("ByVertice"))
      layerElementUV.AddNode(NodeRecord.Create("ReferenceInformationType").AddString("Direct"))
      layerElementUV.AddNode(NodeRecord.Create("UV").AddDoubleArray(uvList))

      Return layerElementUV
    End Function


    Public Shared Function CreateByPolygonVertex(index As Integer, uvs As IEnumerable(Of FMeshUVFloat), uvIndices As IEnumerable(Of Integer), uvIndex As Integer) As NodeRecord
      Dim uvList As New List(Of Double)()
      For Each uv In uvs
        uvList.Add(uv.U)
        uvList.Add(1 - uv.V)
      Next

      Dim layerElementUV As New NodeRecord("LayerElementUV")
      layerElementUV.AddInt32(index)
      layerElementUV.AddNode(NodeRecord.Create("Version").AddInt32(101))
      layerElementUV.AddNode(NodeRecord.Create("Name").AddString($"UV{uvIndex}"))
      layerElementUV.AddNode(NodeRecord.Create("MappingInformationType").AddString("ByPolygonVertex"))
      layerElementUV.AddNode(NodeRecord.Create("ReferenceInformationType").AddString("IndexToDirect"))
      layerElementUV.AddNode(NodeRecord.Create("UV").AddDoubleArray(uvList))
      ' UVIndex holds, for each polygon vertex, a position in the UV array. LoadUVs names this
      ' array, so IndexToDirect layers can be resolved.
      layerElementUV.AddNode(NodeRecord.Create("UVIndex").AddInt32Array(uvIndices))
      Return layerElementUV
    End Function

    Public Shared Sub LoadUVs(geometryNode As NodeRecord, triangleVertices As IEnumerable(Of TriangleVertex))

      Dim uvLoaded As Boolean = False
      Dim nodes As IEnumerable(Of NodeRecord) = geometryNode.GetNodes("LayerElementUV")
      For Each node In nodes

        ' Layers without a leading Int32 layer number are skipped, since there is no channel to
        ' assign their values to.
        Dim layerNumberProperty As Int32Property = node.Properties.OfType(Of Int32Property)()?.FirstOrDefault()
        If layerNumberProperty IsNot Nothing Then
          Dim uvIndex As Integer = layerNumberProperty._value

          Dim uvs As IEnumerable(Of Double) = node.GetNode("UV")?.Properties?.OfType(Of DoubleArrayProperty)()?.FirstOrDefault()?._value
          If uvs IsNot Nothing AndAlso uvs.Any() Then
            Dim uvList As New List(Of IEnumerable(Of Double))()
            ' Pairs up the flat array; an odd trailing value is dropped, so 5 doubles give 2 UVs.
            For uvNr As Integer = 0 To uvs.Count \ 2 - 1
              Dim twoDimensionalUV As Double() = uvs.Skip(uvNr * 2).Take(2).ToArray()
              uvList.Add(twoDimensionalUV)
            Next
            GeometryNodeHelper.AddValuesToTriangleVertex(uvList, node, "UVIndex", triangleVertices, Sub(x, y) x.SetUV(uvIndex, y))
            uvLoaded = True
          End If

        End If

      Next

      ' Layers with an empty or missing UV array do not count. If no layer was loaded, the import
      ' fails.
      If Not uvLoaded Then
        Throw New NotSupportedException("FBX file contains no UV maps")
      End If

    End Sub

  End Class

End Namespace
