' Wraps one static mesh LOD model and reports its vertex, UV, normal, colour and edge layout to
' the shared LOD base class. It builds mesh data and per-section adapters from the model's
' sections and geometry. The model is required and is changed in place by ShiftData and
' LoadGeometryData.
Imports UPK.Utils.BinaryExports
Imports UPK.Utils.Core.Meshes
Imports UPK.Utils.Core.Meshes.Statics
Imports UPK.Utils.Meshes

Namespace Adapters.Objects.Meshes

    Public Class StaticMeshLODAdapter
        Inherits MeshLODAdapterBase
        Implements IStaticMeshLODAdapter

        Private ReadOnly _value As FStaticMeshLODModel

        Public Sub New(value As FStaticMeshLODModel, mesh As IMeshAdapter, lodIndex As Int32, package As IPackageAdapter, adapterFactory As IAdapterFactory, materials As IEnumerable(Of IObjectReferenceAdapter))
            MyBase.New(package, mesh, lodIndex, adapterFactory)
            ' The wrapped model is mandatory because every property reads from it directly.
            If value Is Nothing Then Throw New ArgumentNullException("value")
            _value = value
        End Sub

        Public Overrides ReadOnly Property VertexType As VertexType
            Get
                Return _value.VertexType
            End Get
        End Property
        Public Overrides ReadOnly Property UVType As UVType
            Get
                ' Float UVs in the vertex stream take precedence; otherwise the UV stream's float
                ' flag chooses Float or Half, and with neither source the type is Undefined.
                If _value.VertexStream.MeshUVFloats IsNot Nothing Then
                    Return Core.Meshes.UVType.Float
                ElseIf _value.UVStream IsNot Nothing Then
                    If _value.UVStream.HasStaticFloatUVs Then
                        Return Core.Meshes.UVType.Float
                    Else
                        Return Core.Meshes.UVType.Half
                    End If
                End If
                Return Core.Meshes.UVType.Undefined
            End Get
        End Property
        Public Overrides ReadOnly Property NormalType As NormalType
            Get
                ' Packed is reported only when the UV stream exists, has UVs and carries positions
                ' and normals.
                If _value.UVStream?.UVs IsNot Nothing AndAlso _value.UVStream.HasPosAndNormals Then
                    Return Core.Meshes.NormalType.Packed
                End If
                Return Core.Meshes.NormalType.Undefined
            End Get
        End Property
        Public Overrides ReadOnly Property HasBinormals As Boolean
            Get
                Return _package.Profile.Mesh.FStaticMeshUVItem.HasBinormals
            End Get
        End Property
        Public Overrides ReadOnly Property UVSetCount As Int32
            Get
                Return _value.UVSetCount
            End Get
        End Property
        Public Overrides ReadOnly Property VertexColorSetCount As Int32
            Get
                Dim result As Int32 = 0
                ' Counts a non-empty colour stream as one set and adds the UV stream's own colour
                ' count, e.g. 300 colours plus a count of 1 gives 2.
                If _value.ColorStream?.Colors IsNot Nothing AndAlso _value.ColorStream.Colors.Count > 0 Then result += 1
                If _value.UVStream IsNot Nothing Then result += _value.UVStream.VertexColorCount
                Return result
            End Get
        End Property
        Public Overrides ReadOnly Property HasEdges As Boolean
            Get
                Return _value.Edges IsNot Nothing
            End Get
        End Property
        Public Overrides ReadOnly Property EdgeCount As Int32
            Get
                ' Returns 0 when the model has no edge list.
                If HasEdges Then Return _value.Edges.Count
                Return 0
            End Get
        End Property
        Public Overrides ReadOnly Property MaxTriangleIndex As UInt32
            Get
                Return _value.MaxTriangleIndex
            End Get
        End Property
        Public Overrides Sub ShiftData(sizeDiff As Int64)
            ' Offsets are shifted inside the wrapped model using the package's current profile.
            _value.ShiftLocalOffsets(sizeDiff, _package.Profile)
        End Sub

        Protected Overrides Function GetMeshData() As IMeshData
            Dim result = New MeshData()
            Dim geometryData = _value.GetExtendedGeometryData()
            ' Extended geometry is merged with the base class's cached geometry when present,
            ' otherwise with fresh geometry from the model.
            If _geometryData Is Nothing Then
                geometryData.MergeGeometry(_value.GetGeometryData())
            Else
                geometryData.MergeGeometry(_geometryData)
            End If
            result.GeometryData = geometryData
            Dim materials = New List(Of IObjectReferenceAdapter)
            ' One material reference per section, kept in section order.
            For s As Int32 = 0 To _value.Sections.Count - 1
                Dim section = _value.Sections.Items(s)
                materials.Add(_adapterFactory.CreateObjectReferenceAdapter(section.Material))
            Next
            result.IndexedMaterials = materials
            Return result
        End Function

        Protected Overrides Function GetGeometryData() As IGeometryData
            Return _value.GetGeometryData()
        End Function

        Protected Overrides Sub LoadGeometryData(data As IExtendedGeometryData, boneMap As IBoneMap)
            _value.LoadGeometry(data, _package.Profile)
        End Sub

        Protected Overrides Function LoadMeshSections(package As IPackageAdapter, mesh As IMeshAdapter) As IEnumerable(Of IMeshSectionAdapter)
            Dim sectionAdapters = New List(Of MeshSectionAdapter)
            For index = 0 To _value.Sections.Count - 1
                Dim meshSection = _value.Sections.Items(index)
                Dim isShadowEnabled As Boolean?
                ' Uses the per-section shadow field when the profile stores one, otherwise asks
                ' the owning mesh for that LOD and section.
                If package.Profile.Mesh.FStaticMeshSection.HasEnableShadowCasting Then
                    isShadowEnabled = meshSection.EnableShadowCasting
                Else
                    isShadowEnabled = _mesh.GetIsShadowEnabled(_lodIndex, index)
                End If
                Dim materialRef = _adapterFactory.CreateObjectReferenceAdapter(meshSection.Material)
                ' Each section adapter receives the geometry returned by DoGetGeometryData
                ' together with its own material reference and shadow flag.
                Dim sectionAdapter = New MeshSectionAdapter(package, mesh, _lodIndex, index, DoGetGeometryData(), materialRef, _adapterFactory, isShadowEnabled)
                sectionAdapters.Add(sectionAdapter)
            Next
            Return sectionAdapters
        End Function

        Public Overrides Function GetMaxVertexWeightCount() As Int32
            Return 0
        End Function

    End Class
End Namespace
