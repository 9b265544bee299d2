' Writes and reads per-vertex direction layers whose node and array names are supplied by the
' caller. Both writers flatten vectors with the Y component negated. LoadNormals reads layer 0,
' splits its array into triples and passes them to GeometryNodeHelper.AddValuesToTriangleVertex
' with no index array name. As a result, only Direct references can be loaded.
Option Explicit On
Option Strict On

Imports UPK.Utils.Core
Imports UPK.Utils.FBX.Properties

Namespace FBX.Objects.GeometryNodes

  Public Class LayerElementNormalNode

    Public Shared Function CreateByVertice(nodeName As String, valueName As String, normals As IEnumerable(Of FVector)) As NodeRecord

      ' Y is negated on write. LoadNormals passes the stored values to addNormal unchanged, so
      ' undoing the flip on read is left to the callback.
      Dim doubleValues As IEnumerable(Of Double) = GeometryNodeHelper.GetDoubleArray(normals,
        Function(v) v.X,
        Function(v) -v.Y,
        Function(v) v.Z)

      Dim layerElementColor As New NodeRecord(nodeName)
      layerElementColor.AddInt32(0)
      layerElementColor.AddNode(NodeRecord.Create("Version").AddInt32(101))
      layerElementColor.AddNode(NodeRecord.Create("Name").AddString(""))
      layerElementColor.AddNode(NodeRecord.Create("MappingInformationType").AddString("ByVertice"))
      layerElementColor.AddNode(NodeRecord.Create("ReferenceInformationType").AddString("Direct"))
      layerElementColor.AddNode(NodeRecord.Create(valueName).AddDoubleArray(doubleValues))

      Return layerElementColor
    End Function

    ''' <summary>
    ''' Same output as CreateByVertice except for the mapping, so the vectors must be given one per
    ''' polygon vertex, in polygon-vertex order.
    ''' </summary>
    Public Shared Function CreateByPolygonVertex(nodeName As String, valueName As String, normals As IEnumerable(Of FVector)) As NodeRecord
      Dim doubleValues As IEnumerable(Of Double) = GeometryNodeHelper.GetDoubleArray(normals,
        Function(v) v.X,
        Function(v) -v.Y,
        Function(v) v.Z)

      Dim layerElementColor As New NodeRecord(nodeName)
      layerElementColor.AddInt32(0)
      layerElementColor.AddNode(NodeRecord.Create("Version").AddInt32(101))
      layerElementColor.AddNode(NodeRecord.Create("Name").AddString(""))
      layerElementColor.AddNode(NodeRecord.Create("MappingInformationType").AddString("ByPolygonVertex"))
      layerElementColor.AddNode(NodeRecord.Create("ReferenceInformationType").AddString("Direct"))
      layerElementColor.AddNode(NodeRecord.Create(valueName).AddDoubleArray(doubleValues))

      Return layerElementColor
    End Function

    Public Shared Sub LoadNormals(geometryNode As NodeRecord, nodeName As String, valueName As String, triangleVertices As IEnumerable(Of TriangleVertex), addNormal As Action(Of TriangleVertex, IEnumerable(Of Double)),
                                  isMandatory As Boolean)

      Dim normalCount As Integer = 0

      ' Fetch normals from vertices
      Dim normalNode As NodeRecord = GeometryNodeHelper.GetLayerElementNode(geometryNode, nodeName, 0)
      If normalNode IsNot Nothing Then

        Dim normals As IEnumerable(Of Double) = normalNode.GetNode(valueName)?.Properties.OfType(Of DoubleArrayProperty)()?.FirstOrDefault()?._value
        If normals IsNot Nothing Then

          ' Integer division drops a partial triple: 9 doubles give 3 normals, while 2 doubles
          ' give 0, which is then treated as no normals.
          normalCount = normals.Count \ 3
          If normalCount > 0 Then

            Dim normalList As New List(Of IEnumerable(Of Double))()
            For nr As Integer = 0 To normalCount - 1
              Dim x As Double() = normals.Skip(nr * 3).Take(3).ToArray()
              normalList.Add(x)
            Next

            ' Because the index name is empty, an IndexToDirect layer throws NotSupportedException
            ' instead of being read.
            GeometryNodeHelper.AddValuesToTriangleVertex(normalList, normalNode, "", triangleVertices, addNormal)

          End If

        End If

      End If

      ' normalCount is still 0 when the layer, the value array or a full triple is missing. Only
      ' mandatory data raises an error; optional data is silently skipped.
      If normalCount = 0 Then
        If isMandatory Then
          Throw New NotSupportedException($"FBX file contains no {valueName}.")
        End If
      End If

    End Sub

  End Class

End Namespace
