' Converts FBX geometry arrays to and from the vertex model used for UE3 meshes. For writing,
' VerticesNode and PolygonVertexIndexNode flatten positions (negating Y) and triangle index lists
' into FBX nodes. For reading, GetVertices makes one FBXVertex per position, and
' GetTriangleVertices makes one TriangleVertex per triangle corner, each registering itself on its
' FBXVertex. The Set methods then fill each corner's normals, UVs and colors.
' FBXVertex.GetUE3Vertices merges that position's corners with equal attributes into UE3Vertex
' objects and links each corner to its merged vertex.
Imports UPK.Utils.Core
Imports UPK.Utils.Meshes
Imports UPK.Utils.FBX.Properties

Namespace FBX.Objects.GeometryNodes
Public Class PolygonVertexIndexNode
    ''' <summary>
    ''' Encodes each group of three indices as one FBX polygon whose last index is stored as -(i+1)
    ''' to mark the polygon's end, so 4, 5, 6 becomes 4, 5, -7. The loop runs from 0 to count\3 - 1
    ''' inclusive: an empty list writes an empty array, and one or two trailing indices are dropped.
    ''' </summary>
    Public Shared Function Create(indices As IEnumerable(Of Int32)) As NodeRecord
        Dim pvi As New List(Of Int32)
        Dim numberOfTriangles = (indices.Count() \ 3) - 1
        For idx = 0 To numberOfTriangles
            pvi.Add(indices(idx * 3))
            pvi.Add(indices(idx * 3 + 1))
            pvi.Add(-1 * (indices(idx * 3 + 2) + 1))
        Next

        Return NodeRecord.Create("PolygonVertexIndex").AddInt32Array(pvi)
    End Function

    ''' <summary>
    ''' Reverses Create. Each face takes three consecutive entries: the first two are used as vertex
    ''' indices, and the third is decoded from -(i+1), so -7 selects vertex 6. Faces are paired with
    ''' materialIndices by position, face n taking entry n.
    ''' </summary>
    Public Shared Function GetTriangleVertices(geometryNode As NodeRecord, vertices As IEnumerable(Of FBXVertex), materialIndices As IEnumerable(Of Int32)) As IEnumerable(Of TriangleVertex)
        Dim listTriangleVertices As New List(Of TriangleVertex)
        Dim polygonVertexIndex = geometryNode.GetNode("PolygonVertexIndex")?.Properties.OfType(Of Int32ArrayProperty).FirstOrDefault()?._value

        If polygonVertexIndex IsNot Nothing AndAlso polygonVertexIndex.Any() Then
            ' The face count assumes three entries per polygon. A longer polygon shows up as a
            ' non-negative third entry and throws inside the loop.
            Dim numberOfFaces = polygonVertexIndex.Count() \ 3
            ' Each negative entry ends one polygon. More polygons than material entries would
            ' leave some faces without a material, so this throws before any corner is built.
            If polygonVertexIndex.Count(Function(x) x < 0) > materialIndices.Count() Then
                Throw New NotSupportedException("FBX file contains faces without a material.")
            End If

            For idxFace = 0 To numberOfFaces - 1
                Dim material = materialIndices(idxFace)
                listTriangleVertices.Add(New TriangleVertex(vertices(polygonVertexIndex(idxFace * 3)), material))
                listTriangleVertices.Add(New TriangleVertex(vertices(polygonVertexIndex(idxFace * 3 + 1)), material))
                Dim idx2 = polygonVertexIndex(idxFace * 3 + 2)
                If idx2 >= 0 Then
                    Throw New NotSupportedException("Faces must be triangulated before import")
                End If
                listTriangleVertices.Add(New TriangleVertex(vertices(-1 * idx2 - 1), material))
            Next
        Else
            ' A missing PolygonVertexIndex node and an empty index array are both rejected.
            Throw New NotSupportedException("FBX file contains no faces")
        End If

        Return listTriangleVertices
    End Function
End Class

Public Class VerticesNode
    ''' <summary>
    ''' Flattens positions into X, -Y, Z triples. VectorBase.ToVector negates Y again when the file
    ''' is read back.
    ''' </summary>
    Public Shared Function Create(vertices As IEnumerable(Of FVector)) As NodeRecord
        Dim doubleArray As IEnumerable(Of Double) = GeometryNodeHelper.GetDoubleArray(vertices, Function(v) v.X, Function(v) (-1.0F * v.Y), Function(v) v.Z)
        Return NodeRecord.Create("Vertices").AddDoubleArray(doubleArray)
    End Function

    ''' <summary>
    ''' Splits the flat array into triples, and each FBXVertex keeps its place in the array as
    ''' FBXIndex, which is what polygon indices refer to. Six doubles give vertices 0 and 1, and one
    ''' or two trailing doubles are ignored. A missing or empty array throws.
    ''' </summary>
    Public Shared Function GetVertices(geometryNode As NodeRecord) As IEnumerable(Of FBXVertex)
        Dim listVectors As New List(Of FBXVertex)
        Dim vertices = geometryNode.GetNode("Vertices")?.Properties.OfType(Of DoubleArrayProperty).FirstOrDefault()?._value
        If vertices IsNot Nothing AndAlso vertices.Any() Then
            Dim numberOfVertices = (vertices.Count() \ 3) - 1
            For index = 0 To numberOfVertices
                Dim vertex = New FBXVertex(vertices.Skip(index * 3).Take(3).ToArray(), index)
                listVectors.Add(vertex)
            Next
        Else
            Throw New NotSupportedException("FBX file contains no vertices")
        End If

        Return listVectors
    End Function
End Class

''' <summary>
''' Holds a position read from the file, every triangle corner that uses it, and the bone weights
''' that apply to it.
''' </summary>
Public Class FBXVertex
    Inherits VectorBase

    Private ReadOnly _fbxIndex As Int32
    Private _triangleVertices As New List(Of TriangleVertex)
    ''' <summary>
    ''' GetUE3Vertices hands this same list object to each UE3Vertex it makes, so weights added or
    ''' cleared later are still seen through those vertices.
    ''' </summary>
    Private _weighedBones As New List(Of IWeighedVertex)

    Public Sub New(coords As IEnumerable(Of Double), fbxIndex As Int32)
        MyBase.New(coords)
        _fbxIndex = fbxIndex
    End Sub

    Public ReadOnly Property FBXIndex As Int32
        Get
            Return _fbxIndex
        End Get
    End Property

    Public Sub AddTriangleVertex(value As TriangleVertex)
        _triangleVertices.Add(value)
    End Sub

    Public Sub ClearWeights()
        _weighedBones.Clear()
    End Sub

    Public Sub AddWeights(weights As IEnumerable(Of IWeighedVertex))
        _weighedBones.AddRange(weights)
    End Sub

    ''' <summary>
    ''' A corner that matches an existing UE3Vertex reuses it; otherwise a new one is built from
    ''' this position, that corner and the shared weights. For example, three corners of which two
    ''' share UVs, normal, tangent and section yield two UE3Vertex objects. Each corner is given its
    ''' UE3Vertex, and calling this again builds new objects and relinks the corners to them.
    ''' </summary>
    Public Function GetUE3Vertices() As IEnumerable(Of UE3Vertex)
        Dim uniqueVertices As New List(Of UE3Vertex)

        For Each tr In _triangleVertices
            'split triangle vertices by unique sets of UVs
            Dim uniqueVertex = uniqueVertices.FirstOrDefault(Function(x) x.IsMatch(tr))
            If uniqueVertex Is Nothing Then
                'Create a new UE3Vertex
                uniqueVertex = New UE3Vertex(Me, tr, _weighedBones)
                uniqueVertices.Add(uniqueVertex)
            End If
            tr.SetUniqueVertex(uniqueVertex)
        Next

        Return uniqueVertices
    End Function
End Class

Public Class Normal
    Inherits VectorBase

    Public Sub New(coords As IEnumerable(Of Double))
        MyBase.New(coords)
    End Sub
End Class

Public Class TriangleVertex
    Implements IEquatable(Of TriangleVertex)

    Private ReadOnly _vertex As FBXVertex
    Private ReadOnly _section As Int32 '_section is the material index of the triangle
    Private _normal As Normal
    Private _binormal As Normal
    Private _tangent As Normal
    Private _uvSet As New Dictionary(Of Int32, UV)
    Private _color As VertexColor
    Private _ue3Vertex As UE3Vertex

    ''' <summary>
    ''' Registers itself on its FBXVertex during construction, so GetUE3Vertices later sees every
    ''' corner created for that position.
    ''' </summary>
    Public Sub New(vertex As FBXVertex, section As Int32)
        'Reference: http://help.autodesk.com/cloudhelp/2016/ENU/FBX-Developer-Help/cpp_ref/class_fbx_mesh.html
        _vertex = vertex
        _vertex.AddTriangleVertex(Me)
        _section = section
    End Sub

    Public ReadOnly Property Vertex As FBXVertex
        Get
            Return _vertex
        End Get
    End Property

    Public ReadOnly Property Section As Int32
        Get
            Return _section
        End Get
    End Property

    Public ReadOnly Property UE3Vertex As UE3Vertex
        Get
            Return _ue3Vertex
        End Get
    End Property

    Public ReadOnly Property Normal As Normal
        Get
            Return _normal
        End Get
    End Property

    Public ReadOnly Property Binormal As Normal
        Get
            Return _binormal
        End Get
    End Property

    Public ReadOnly Property Tangent As Normal
        Get
            Return _tangent
        End Get
    End Property

    Public ReadOnly Property UVs As IDictionary(Of Int32, UV)
        Get
            Return _uvSet
        End Get
    End Property

    Public ReadOnly Property Color As VertexColor
        Get
            Return _color
        End Get
    End Property

    Public Sub SetNormal(coords As IEnumerable(Of Double))
        _normal = New Normal(coords)
    End Sub

    Public Sub SetBinormal(coords As IEnumerable(Of Double))
        _binormal = New Normal(coords)
    End Sub

    Public Sub SetTangent(coords As IEnumerable(Of Double))
        _tangent = New Normal(coords)
    End Sub

    ''' <summary>
    ''' Dictionary.Add throws if the same UV set index is set twice on one corner.
    ''' </summary>
    Public Sub SetUV(index As Int32, uv As IEnumerable(Of Double))
        _uvSet.Add(index, New UV(uv))
    End Sub

    Public Sub SetColor(rgba As IEnumerable(Of Double))
        _color = New VertexColor(rgba)
    End Sub

    Public Sub SetUniqueVertex(vertex As UE3Vertex)
        _ue3Vertex = vertex
    End Sub

    ''' <summary>
    ''' Decides whether two corners can share one UE3Vertex. Section, UV sets, normal and tangent
    ''' must match exactly, and color is compared only when this corner has one. Binormal and
    ''' position are not compared; GetUE3Vertices only ever compares corners of the same FBXVertex.
    ''' </summary>
    Public Overloads Function Equals(other As TriangleVertex) As Boolean Implements IEquatable(Of TriangleVertex).Equals
        If other Is Nothing Then
            Return False
        End If

        If _section <> other._section Then
            Return False
        End If

        ' UV sets are looked up by keys 0 to Count - 1, so both corners are expected to number
        ' their sets from zero.
        For i = 0 To _uvSet.Count - 1
            If Not _uvSet(i).Equals(other._uvSet(i)) Then
                Return False
            End If
        Next

        If Not _normal.Equals(other._normal) Then
            Return False
        End If

        If Not _tangent.Equals(other._tangent) Then
            Return False
        End If

        If _color IsNot Nothing AndAlso Not _color.Equals(other._color) Then
            Return False
        End If

        Return True
    End Function
End Class

''' <summary>
''' One output vertex: the FBX position copied through VectorBase, plus the attributes of the corner
''' that created it, which every matching corner shares.
''' </summary>
Public Class UE3Vertex
    Inherits VectorBase

    Private ReadOnly _triangleVertex As TriangleVertex
    Private ReadOnly _weighedBones As IEnumerable(Of IWeighedVertex)
    Private _Index As Int32

    Public Sub New(vertex As FBXVertex, triangleVertex As TriangleVertex, weighedBones As IEnumerable(Of IWeighedVertex))
        MyBase.New(vertex)
        _triangleVertex = triangleVertex
        _weighedBones = weighedBones
    End Sub

    ''' <summary>
    ''' Set by the caller, and read by GetWeighedVertices, so it must be assigned before the weights
    ''' are requested.
    ''' </summary>
    Public Property Index As Int32
        Get
            Return _Index
        End Get
        Set(value As Int32)
            _Index = value
        End Set
    End Property

    Public ReadOnly Property Section As Int32
        Get
            Return _triangleVertex.Section
        End Get
    End Property

    Public ReadOnly Property Normal As Normal
        Get
            Return _triangleVertex.Normal
        End Get
    End Property

    Public ReadOnly Property Binormal As Normal
        Get
            Return _triangleVertex.Binormal
        End Get
    End Property

    Public ReadOnly Property Tangent As Normal
        Get
            Return _triangleVertex.Tangent
        End Get
    End Property

    Public ReadOnly Property UVs As IDictionary(Of Int32, UV)
        Get
            Return _triangleVertex.UVs()
        End Get
    End Property

    Public ReadOnly Property Color As VertexColor
        Get
            Return _triangleVertex.Color
        End Get
    End Property

    Public Function GetWeighedVertices() As IEnumerable(Of IWeighedVertex)
        ' Builds one weight per bone from this vertex's current Index, the bone name and the byte
        ' weight, returned as a fixed array.
        Return (From x In _weighedBones Select New UE3WeighedVertex(Index, x.BoneName, x.BoneWeightByte)).ToArray()
    End Function

    Public Function IsMatch(triangleVertex As TriangleVertex) As Boolean
        Return _triangleVertex.Equals(triangleVertex)
    End Function
End Class

Public Class UV
    Implements IEquatable(Of UV)

    Private ReadOnly _u As Double
    Private ReadOnly _v As Double

    ''' <summary>
    ''' Nothing gives the default (0, 1), which ToFMeshUVFloat turns into (0, 0).
    ''' </summary>
    Public Sub New(uv As IEnumerable(Of Double))
        If uv Is Nothing Then
            _u = 0.0R
            _v = 1.0R
        Else
            _u = uv(0)
            _v = uv(1)
        End If
    End Sub

    ''' <summary>
    ''' V is flipped as 1 - v, so 0.25 becomes 0.75.
    ''' </summary>
    Public Function ToFMeshUVFloat() As Core.Meshes.FMeshUVFloat
        Return New Core.Meshes.FMeshUVFloat() With {
            .U = CSng(_u),
            .V = 1.0F - CSng(_v)}
    End Function

    ''' <summary>
    ''' Both components must be exactly equal; there is no tolerance.
    ''' </summary>
    Public Overloads Function Equals(other As UV) As Boolean Implements IEquatable(Of UV).Equals
        If other Is Nothing Then
            Return False
        End If

        If _u <> other._u Then
            Return False
        End If

        If _v <> other._v Then
            Return False
        End If

        Return True
    End Function
End Class

Public Class VectorBase
    Implements IEquatable(Of VectorBase)

    Private ReadOnly _x As Double
    Private ReadOnly _y As Double
    Private ReadOnly _z As Double

    Public Sub New(vector As VectorBase)
        If vector Is Nothing Then
            Throw New ArgumentNullException("vector")
        End If
        _x = vector._x
        _y = vector._y
        _z = vector._z
    End Sub

    ''' <summary>
    ''' Nothing leaves all three components at 0; otherwise the first three values are read.
    ''' </summary>
    Public Sub New(coords As IEnumerable(Of Double))
        If coords IsNot Nothing Then
            _x = coords(0)
            _y = coords(1)
            _z = coords(2)
        End If
    End Sub

    ''' <summary>
    ''' Negates Y, undoing the negation in VerticesNode.Create, so stored (1, 2, 3) becomes (1, -2,
    ''' 3).
    ''' </summary>
    Public Function ToVector() As Core.FVector
        Return New Core.FVector() With {
            .X = CSng(_x),
            .Y = -1 * CSng(_y),
            .Z = CSng(_z)}
    End Function

    ''' <summary>
    ''' Equal only for the same runtime type and exactly equal components, so a Normal never equals
    ''' a UE3Vertex at the same coordinates.
    ''' </summary>
    Public Overloads Function Equals(other As VectorBase) As Boolean Implements IEquatable(Of VectorBase).Equals
        If other Is Nothing Then
            Return False
        End If

        If other.GetType() IsNot Me.GetType() Then
            Return False
        End If

        If _x <> other._x Then
            Return False
        End If

        If _y <> other._y Then
            Return False
        End If

        If _z <> other._z Then
            Return False
        End If

        Return True
    End Function
End Class

Public Class VertexColor
    Implements IEquatable(Of VertexColor)

    Private ReadOnly _r As Double
    Private ReadOnly _g As Double
    Private ReadOnly _b As Double
    Private ReadOnly _a As Double

    ''' <summary>
    ''' Nothing gives mid grey with full alpha; otherwise the first four values are read as R, G, B,
    ''' A.
    ''' </summary>
    Public Sub New(rgba As IEnumerable(Of Double))
        If rgba Is Nothing Then
            _r = 0.5R
            _g = 0.5R
            _b = 0.5R
            _a = 1.0R
        Else
            _r = rgba(0)
            _g = rgba(1)
            _b = rgba(2)
            _a = rgba(3)
        End If
    End Sub

    ''' <summary>
    ''' Scales each 0..1 channel to a byte with CByte, which rounds half to even, so 0.5 * 255 =
    ''' 127.5 becomes 128. A channel far enough outside 0..1 overflows the byte and throws.
    ''' </summary>
    Public Function ToFColor() As Core.FColor
        Return New Core.FColor() With {
            .R = CByte(_r * 255),
            .G = CByte(_g * 255),
            .B = CByte(_b * 255),
            .A = CByte(_a * 255)}
    End Function

    ''' <summary>
    ''' All four channels must be exactly equal.
    ''' </summary>
    Public Overloads Function Equals(other As VertexColor) As Boolean Implements IEquatable(Of VertexColor).Equals
        If other Is Nothing Then
            Return False
        End If

        If _r <> other._r Then
            Return False
        End If

        If _g <> other._g Then
            Return False
        End If

        If _b <> other._b Then
            Return False
        End If

        If _a <> other._a Then
            Return False
        End If

        Return True
    End Function
End Class
End Namespace
