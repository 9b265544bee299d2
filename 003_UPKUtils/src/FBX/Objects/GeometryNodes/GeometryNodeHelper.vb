' Maps the data arrays of an FBX geometry layer onto triangle vertices, and flattens vectors and
' colours into the flat double lists those layers store. The layer readers split an array into
' per-item chunks and pass them to AddValuesToTriangleVertex. That method reads the layer's
' MappingInformationType and ReferenceInformationType to decide how each triangle vertex finds its
' value. GetLayerElementNode selects which layer of a kind is read, by its layer number.
Option Strict On
Option Explicit On

Imports UPK.Utils.Core
Imports UPK.Utils.FBX
Imports UPK.Utils.FBX.Objects.GeometryNodes
Imports UPK.Utils.FBX.Properties

Namespace FBX.Objects.GeometryNodes

  Public Class GeometryNodeHelper

    ''' <summary>
    ''' Delivers one value per triangle vertex only through addValues; the returned array is always
    ''' empty. For the ByPolygonVertex cases, the position in triangleVertices is the lookup key, so
    ''' it must follow the file's polygon-vertex order.
    ''' </summary>
    Public Shared Function AddValuesToTriangleVertex(Of TValue)(values As IEnumerable(Of TValue), node As NodeRecord, indexName As String, triangleVertices As IEnumerable(Of TriangleVertex), addValues As Action(Of TriangleVertex, TValue)) As IEnumerable(Of TValue)

      Dim mappingInfoType As String = GetMappingInformationType(node)
      Dim refInfoType As String = GetReferenceInformationType(node)

      If mappingInfoType = "ByVertice" AndAlso refInfoType = "Direct" Then
        For Each triangleVertex In triangleVertices
          Dim vertexIndex As Integer = triangleVertex.Vertex.FBXIndex
          Dim value As TValue = values(vertexIndex)
          addValues(triangleVertex, value)
        Next
      ElseIf mappingInfoType = "ByPolygonVertex" AndAlso refInfoType = "Direct" Then
        For polygonVertexIndex As Integer = 0 To triangleVertices.Count - 1
          Dim triangleVertex As TriangleVertex = triangleVertices(polygonVertexIndex)
          Dim value As TValue = values(polygonVertexIndex)
          addValues(triangleVertex, value)
        Next
      ElseIf mappingInfoType = "ByPolygonVertex" AndAlso refInfoType = "IndexToDirect" Then
        ' IndexToDirect needs the name of the index array. Callers that pass an empty name, as the
        ' normal loader does, get this combination reported as unsupported.
        If String.IsNullOrEmpty(indexName) Then
          ThrowUnsupportedReferenceInformationType(node.Name, mappingInfoType, refInfoType)
        Else
          Dim indexNode As NodeRecord = node.GetNode(indexName)
          Dim indexList As IEnumerable(Of Integer) = indexNode?.Properties?.OfType(Of Int32ArrayProperty)()?.FirstOrDefault()?._value
          For polygonVertexIndex As Integer = 0 To triangleVertices.Count - 1
            Dim triangleVertex As TriangleVertex = triangleVertices(polygonVertexIndex)
            ' One level of indirection: with indexList {2, 0}, triangle vertex 0 receives
            ' values(2) and vertex 1 receives values(0).
            Dim valueIndex As Integer = indexList(polygonVertexIndex)
            Dim value As TValue = values(valueIndex)
            addValues(triangleVertex, value)
          Next
        End If
      Else
        ' Any other combination throws, including a missing mapping or reference node, which
        ' yields Nothing here.
        ThrowUnsupportedReferenceInformationType(node.Name, mappingInfoType, refInfoType)
      End If

      Return New TValue() {}

    End Function

    Public Shared Sub ThrowUnsupportedReferenceInformationType(nodeName As String, mappingInfoType As String, refInfoType As String)
      Throw New NotSupportedException($"{nodeName}: Unsupported mapping: MappingInformationType '{mappingInfoType}' / ReferenceInformationType '{refInfoType}'")
    End Sub

    Public Shared Function GetReferenceInformationType(node As NodeRecord) As String
      Return node.GetNode("ReferenceInformationType")?.Properties.OfType(Of StringProperty)()?.FirstOrDefault()?._value
    End Function

    Public Shared Function GetMappingInformationType(node As NodeRecord) As String
      Return node.GetNode("MappingInformationType")?.Properties.OfType(Of StringProperty)()?.FirstOrDefault()?._value
    End Function

    ''' <summary>
    ''' The caller-supplied accessors let a writer change an axis without touching this loop; the
    ''' normal writer negates Y, for example.
    ''' </summary>
    Public Shared Function GetDoubleArray(values As IEnumerable(Of FVector), getX As Func(Of FVector, Double), getY As Func(Of FVector, Double), getZ As Func(Of FVector, Double)) As IEnumerable(Of Double)
      Dim valueList As New List(Of Double)()
      For Each value In values
        valueList.Add(getX(value))
        valueList.Add(getY(value))
        valueList.Add(getZ(value))
      Next
      Return valueList
    End Function

    ''' <summary>
    ''' Writes four doubles per colour in R, G, B, A order, each divided by 255, so 255 becomes 1.0
    ''' and 128 about 0.502.
    ''' </summary>
    Public Shared Function GetDoubleArray(vertexColors As IEnumerable(Of FColor)) As IEnumerable(Of Double)
      Dim valueList As New List(Of Double)()
      For Each value In vertexColors
        valueList.Add(value.R / 255.0)
        valueList.Add(value.G / 255.0)
        valueList.Add(value.B / 255.0)
        valueList.Add(value.A / 255.0)
      Next
      Return valueList
    End Function

    ''' <summary>
    ''' Returns the first child named layerNodeName whose first Int32 property (the layer number)
    ''' equals index, or Nothing. Children without an Int32 property are skipped.
    ''' </summary>
    Public Shared Function GetLayerElementNode(geometry As NodeRecord, layerNodeName As String, index As Integer) As NodeRecord
      Dim foundNode As NodeRecord = Nothing
      Dim layerElementNodes As IEnumerable(Of NodeRecord) = geometry.GetNodes(layerNodeName)
      For Each layerElementNode In layerElementNodes
        Dim layerNumberProperty As Int32Property = layerElementNode.Properties.OfType(Of Int32Property)()?.FirstOrDefault()
        If layerNumberProperty IsNot Nothing AndAlso index = layerNumberProperty._value Then
          foundNode = layerElementNode
          Exit For
        End If
      Next
      Return foundNode
    End Function

  End Class

End Namespace
