' Wraps an FBX "Deformer" object record, either read from an existing node or built fresh as a
' skin or a cluster together with its child records. The parsing constructor reads the id, the
' type string, whether Transform and TransformLink children exist, the TransformLink matrix and
' the length of the Weights array. The two building constructors append properties and child nodes
' in a fixed order. GetWeighedVertices lazily pairs the Indexes and Weights arrays into vertices
' and caches the result. The shared lookups filter the children of an objects node by name and
' type string and wrap each match; Parent, Children, Geometry and Model are links that callers set
' and this class only stores.
Imports System.Diagnostics
Imports System.Linq
Imports System.Numerics

Imports UPK.Utils.FBX.Properties
Imports UPK.Utils.Meshes

Namespace FBX.Objects
    <DebuggerDisplay("{IdString}")>
    Public Class DeformerNode
        Inherits NodeRecord

        ''' <summary>
        ''' Cached vertex list. It stays Nothing for a parsed node until GetWeighedVertices fills
        ''' it, while the building constructors set it at once. Once set, it is returned whatever
        ''' bone name is passed later.
        ''' </summary>
        Private _weighedVertices As IEnumerable(Of IWeighedVertex)

        Sub New(node As NodeRecord)
            MyBase.New(node)

            Children = New List(Of DeformerNode)()

            ' The id is the first Int64 property; First throws if the node has none, so a record
            ' without one cannot be wrapped.
            _Id = Properties.OfType(Of Int64Property)().First()._value

            _TransformMatrix = Matrix4x4.Identity

            ' Read transform information in node
            Dim deformerType = Properties.OfType(Of StringProperty)().FirstOrDefault()
            If deformerType IsNot Nothing Then
                ' Value2 of the first string property is the same value IsDeformerNode compares,
                ' so a parsed node reports "Deformer" or "SubDeformer" here.
                _DeformerType = deformerType.Value2
            End If

            Dim transformNode = GetNode("Transform")
            _HasTransform = transformNode IsNot Nothing

            Dim transformLinkNode = GetNode("TransformLink")
            _HasTransformLink = transformLinkNode IsNot Nothing

            ' Only TransformLink feeds TransformMatrix; for Transform just its presence is
            ' recorded. Without a double array the matrix stays Identity.
            If HasTransformLink Then
                Dim transformArray = transformLinkNode.Properties.OfType(Of DoubleArrayProperty)().FirstOrDefault()
                If transformArray IsNot Nothing Then
                    _TransformMatrix = transformArray.ToMatrix4x4()
                End If
            End If

            Dim weightsNode = GetNode("Weights")
            If weightsNode IsNot Nothing Then
                Dim flatArray = weightsNode.Properties.OfType(Of DoubleArrayProperty)().FirstOrDefault()
                If flatArray IsNot Nothing Then
                    ' WeightCount is the number of entries in the Weights array, and stays 0 when
                    ' there is no Weights node or array.
                    _WeightCount = flatArray._value.Count()
                End If
            End If
        End Sub

        Public Overrides Function ToString() As String
            Return $"Deformer {Id} ({DeformerType}): {WeightCount} weights, Transform={HasTransform}, TransformLink={HasTransformLink}"
        End Function

        ''' <summary>
        ''' Builds a skin deformer: the id, two string properties, then Version 101 and
        ''' Link_DeformAcuracy. DeformerType is left Nothing on this path.
        ''' </summary>
        Sub New(id As Long)
            MyBase.New("Deformer")

            Children = New List(Of DeformerNode)()

            _Id = id
            _TransformMatrix = Matrix4x4.Identity
            ' An empty array makes GetWeighedVertices return nothing for a skin instead of
            ' searching for Indexes and Weights nodes it never writes.
            _weighedVertices = New IWeighedVertex() {}

            AddInt64(id)
            AddString("", "Deformer") ' null + 0x1 + Deformer
            AddString("Skin")
            AddNode(Create("Version").AddInt32(101))
            AddNode(Create("Link_DeformAcuracy").AddDouble(101))
        End Sub

        ''' <summary>
        ''' Builds a cluster. If weighedVertices is Nothing, the cache stays Nothing, so
        ''' GetWeighedVertices later searches, finds no Indexes node and returns an empty array.
        ''' </summary>
        Sub New(id As Long, weighedVertices As IEnumerable(Of IWeighedVertex), transformMatrix As Matrix4x4)
            MyBase.New("Deformer")

            Children = New List(Of DeformerNode)()

            _Id = id
            _TransformMatrix = transformMatrix
            _DeformerType = "SubDeformer"
            _weighedVertices = weighedVertices

            AddInt64(id)
            AddString("", DeformerType) ' null + 0x1 + SubDeformer
            AddString("Cluster")
            AddNode(Create("Version").AddInt32(100))
            AddNode(Create("Mode").AddString("Total1"))

            Dim userData = New NodeRecord("UserData")
            userData.AddString("")
            userData.AddString("")
            AddNode(userData)

            ' Both arrays come from the same sequence in the same order, so position i of Indexes
            ' matches position i of Weights. An empty sequence writes neither node.
            If weighedVertices IsNot Nothing AndAlso weighedVertices.Any() Then

                ' Vertex index array
                Dim indices = weighedVertices.Select(Function(x) x.VertexIndex).ToArray()
                AddNode(Create("Indexes").AddInt32Array(indices))

                ' Vertex weight array
                Dim weights = weighedVertices.Select(Function(x) x.BoneWeightDouble).ToArray()
                AddNode(Create("Weights").AddDoubleArray(weights))
            End If

            ' Transform holds the inverse of the given matrix and TransformLink holds the matrix
            ' itself, written in that order after UserData.
            Dim transformMatrixInv = Matrix4x4.Identity
            Matrix4x4.Invert(transformMatrix, transformMatrixInv)

            AddNode(Create("Transform").AddDoubleArray(transformMatrixInv))
            AddNode(Create("TransformLink").AddDoubleArray(transformMatrix))
        End Sub

        Private _Id As Long
        Public ReadOnly Property Id As Long
            Get
                Return _Id
            End Get
        End Property

        Private _TransformMatrix As Matrix4x4
        Public ReadOnly Property TransformMatrix As Matrix4x4
            Get
                Return _TransformMatrix
            End Get
        End Property

        Private _DeformerType As String
        Public ReadOnly Property DeformerType As String
            Get
                Return _DeformerType
            End Get
        End Property

        Private _HasTransform As Boolean
        Public ReadOnly Property HasTransform As Boolean
            Get
                Return _HasTransform
            End Get
        End Property

        Private _HasTransformLink As Boolean
        Public ReadOnly Property HasTransformLink As Boolean
            Get
                Return _HasTransformLink
            End Get
        End Property

        Private _WeightCount As Integer
        Public ReadOnly Property WeightCount As Integer
            Get
                Return _WeightCount
            End Get
        End Property

        Private _Parent As DeformerNode
        Public Property Parent As DeformerNode
            Get
                Return _Parent
            End Get
            Set(value As DeformerNode)
                _Parent = value
            End Set
        End Property

        Private _Geometry As GeometryNode
        Public Property Geometry As GeometryNode
            Get
                Return _Geometry
            End Get
            Set(value As GeometryNode)
                _Geometry = value
            End Set
        End Property

        Private _Children As List(Of DeformerNode)
        Public Property Children As List(Of DeformerNode)
            Get
                Return _Children
            End Get
            Set(value As List(Of DeformerNode))
                _Children = value
            End Set
        End Property

        Private _Model As ModelNode
        Public Property Model As ModelNode
            Get
                Return _Model
            End Get
            Set(value As ModelNode)
                _Model = value
            End Set
        End Property

        ''' <summary>
        ''' Pairs Indexes and Weights by position: Indexes [4, 7] with Weights [0.5, 0.25] give (4,
        ''' boneName, 0.5) and (7, boneName, 0.25). If either array is missing or the lengths
        ''' differ, an empty array is cached instead.
        ''' </summary>
        Public Function GetWeighedVertices(boneName As String) As IEnumerable(Of IWeighedVertex)
            If _weighedVertices Is Nothing Then
                ' Vertex index array
                Dim indices As IEnumerable(Of Integer) = GetNode("Indexes")?.Properties.OfType(Of Int32ArrayProperty)().FirstOrDefault()?._value
                If indices IsNot Nothing Then

                    ' Vertex weight array
                    Dim weights As IEnumerable(Of Double) = GetNode("Weights")?.Properties.OfType(Of DoubleArrayProperty)().FirstOrDefault()?._value
                    If weights IsNot Nothing AndAlso indices.Count() = weights.Count() Then
                        Dim vertices = New List(Of IWeighedVertex)()
                        For i = 0 To indices.Count() - 1
                            Dim vertex = New FBXWeighedVertex(indices(i), boneName, weights(i))
                            vertices.Add(vertex)
                        Next
                        _weighedVertices = vertices
                    End If
                End If

                ' Caching the empty result stops later calls from searching the child nodes again.
                If _weighedVertices Is Nothing Then
                    _weighedVertices = New IWeighedVertex() {}
                End If
            End If

            Return _weighedVertices
        End Function

        ''' <summary>
        ''' Passing Nothing disables the type check, so every qualifying Deformer node is returned.
        ''' </summary>
        Public Shared Function GetDeformerNodes(objects As NodeRecord) As IEnumerable(Of DeformerNode)
            Return GetDeformerNodes(objects, Nothing)
        End Function

        Public Shared Function GetMainDeformerNodes(objects As NodeRecord) As IEnumerable(Of DeformerNode)
            Return GetDeformerNodes(objects, "Deformer")
        End Function

        Public Shared Function GetSubDeformerNodes(objects As NodeRecord) As IEnumerable(Of DeformerNode)
            Return GetDeformerNodes(objects, "SubDeformer")
        End Function

        ''' <summary>
        ''' Each matching child becomes a new DeformerNode, so every call returns fresh wrappers
        ''' with empty Parent, Geometry and Model links.
        ''' </summary>
        Private Shared Function GetDeformerNodes(objects As NodeRecord, deformerType As String) As IEnumerable(Of DeformerNode)
            Dim nodes = objects.Nodes _
                .Where(Function(x) IsDeformerNode(x, deformerType)) _
                .ToArray()

            Return nodes _
                .Select(Function(x) New DeformerNode(x)) _
                .ToArray()
        End Function

        Private Shared Function IsDeformerNode(node As NodeRecord, deformerType As String) As Boolean
            If node.Name <> "Deformer" Then
                Return False
            End If

            Dim properties = node.Properties.OfType(Of StringProperty)().ToArray()
            ' Requires at least two string properties, as the building constructors write; nodes
            ' with fewer are skipped by every lookup.
            If properties.Count() < 2 Then
                Return False
            End If

            ' An empty or Nothing type accepts any such node; otherwise Value2 of the first string
            ' property must equal it exactly.
            Return String.IsNullOrEmpty(deformerType) OrElse properties.First().Value2 = deformerType
        End Function

    End Class

End Namespace
