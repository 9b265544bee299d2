' Wraps one skeletal-mesh level-of-detail model (FStaticLODModel) behind the shared mesh LOD
' adapter base. Vertex-format properties are read from the model's GPU skin data when it exists,
' with fixed fallbacks otherwise. Mesh data is built from per-section materials plus geometry that
' merges bone-aware extended data with either the cached geometry or geometry read from the model.
' Sections are built one per model section, from the chunk each one references. ClearGeometryData
' drops both cached values held by the base class.
Imports UPK.Utils.Meshes
Imports UPK.Utils.Core.Meshes
Imports UPK.Utils.Core.Meshes.Skeletals

Namespace Adapters.Objects.Meshes
Public Class SkeletalMeshLODAdapter
    Inherits MeshLODAdapterBase
    Implements ISkeletalMeshLODAdapter

    ''' <summary>
    ''' The wrapped LOD model, rejected in the constructor if null.
    ''' </summary>
    Private ReadOnly _value As FStaticLODModel
    ''' <summary>
    ''' Kept as ISkeletalMeshAdapter so GetIndexedBones is reachable; the same object is also handed
    ''' to the base constructor.
    ''' </summary>
    Private ReadOnly _skeletalMesh As ISkeletalMeshAdapter


    Public Sub New(value As FStaticLODModel,
                   skeletalMesh As ISkeletalMeshAdapter,
                   lodIndex As Integer,
                   package As IPackageAdapter,
                   adapterFactory As IAdapterFactory)
        MyBase.New(package, skeletalMesh, lodIndex, adapterFactory)
        ' The null check runs only after the base constructor has already received the other
        ' arguments.
        If value Is Nothing Then Throw New ArgumentNullException(NameOf(value))
        _value = value
        _skeletalMesh = skeletalMesh
    End Sub


    ''' <summary>
    ''' Without GPU skin data the format properties report Undefined, and UVSetCount reports 0.
    ''' </summary>
    Public Overrides ReadOnly Property VertexType As VertexType
        Get
            Return If(_value.GPUSkin Is Nothing, VertexType.Undefined, _value.GPUSkin.VertexType)
        End Get
    End Property

    Public Overrides ReadOnly Property UVSetCount As Integer
        Get
            Return If(_value.GPUSkin Is Nothing, 0, _value.GPUSkin.UVSetCount)
        End Get
    End Property

    Public Overrides ReadOnly Property UVType As UVType
        Get
            Return If(_value.GPUSkin Is Nothing, UVType.Undefined, _value.GPUSkin.UVType)
        End Get
    End Property

    Public Overrides ReadOnly Property NormalType As NormalType
        Get
            Return If(_value.GPUSkin Is Nothing, NormalType.Undefined, _value.GPUSkin.NormalType)
        End Get
    End Property

    Public Overrides ReadOnly Property HasBinormals As Boolean
        Get
            ' Soft vertex data always reports binormals; any other case defers to the package
            ' profile's FGPUVert setting.
            If _value.GPUSkin IsNot Nothing AndAlso _value.GPUSkin.VertexType = VertexType.Soft Then
                Return True
            End If
            Return _package.Profile.Mesh.FGPUVert.HasBinormals
        End Get
    End Property

    Public Overrides ReadOnly Property VertexColorSetCount As Integer
        Get
            Dim numSets = 0
            ' A non-empty VertexColor list counts as one set, added to the GPU skin's own count:
            ' colors present plus a skin count of 1 gives 2.
            If _value.VertexColor IsNot Nothing AndAlso _value.VertexColor.Count > 0 Then
                numSets += 1
            End If
            If _value.GPUSkin IsNot Nothing Then
                numSets += _value.GPUSkin.VertexColorSetCount
            End If
            Return numSets
        End Get
    End Property


    Public Overrides ReadOnly Property HasEdges As Boolean
        Get
            Return _value.Edges IsNot Nothing
        End Get
    End Property

    Public Overrides ReadOnly Property EdgeCount As Integer
        Get
            ' A null edge list gives 0 rather than an error.
            If HasEdges Then
                Return _value.Edges.Count
            Else
                Return 0
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property MaxTriangleIndex As UInteger
        Get
            Return _value.MaxTriangleIndex
        End Get
    End Property


    Public Overrides Sub ShiftData(sizeDiff As Long)
        _value.ShiftLocalOffsets(sizeDiff, _package.Profile)
    End Sub


    Public Overrides Function GetMaxVertexWeightCount() As Integer
        Return _value.GetMaxVertexWeightCount(_package.Profile)
    End Function


    Public Sub ClearGeometryData() Implements ISkeletalMeshLODAdapter.ClearGeometryData
        _geometryData = Nothing
        _meshData = Nothing
    End Sub


    Protected Overrides Function GetMeshData() As IMeshData
        Dim meshData = New MeshData

        Dim indexedMaterials = New List(Of IObjectReferenceAdapter)

        ' One material per section, in section order, looked up by the section's MaterialIndex; a
        ' null slot becomes an adapter over an empty UObjectReference, so the list stays aligned
        ' with the sections.
        For index = 0 To _value.Sections.Count - 1
            Dim section = _value.Sections.Items(index)
            Dim materialIndex = section.MaterialIndex
            Dim material = _mesh.GetMaterialReferences()(materialIndex)
            If material Is Nothing Then
                material = _adapterFactory.CreateObjectReferenceAdapter(New Core.UObjectReference)
            End If
            indexedMaterials.Add(material)
        Next

        meshData.IndexedMaterials = indexedMaterials

        Dim geomData = New ExtendedGeometryData
        ' Bones are fetched once and serve both as the geometry's bone list and as input to the
        ' extended data.
        Dim bones = _skeletalMesh.GetIndexedBones()
        geomData.Bones = bones
        geomData.MergeGeometry(_value.GetExtendedGeometryData(bones))
        ' Extended data is merged first; a cached _geometryData then takes precedence over reading
        ' geometry from the model again.
        If _geometryData Is Nothing Then
            geomData.MergeGeometry(_value.GetGeometryData())
        Else
            geomData.MergeGeometry(_geometryData)
        End If
        meshData.GeometryData = geomData

        Return meshData
    End Function


    Protected Overrides Function GetGeometryData() As IGeometryData
        Return _value.GetGeometryData()
    End Function


    Protected Overrides Sub LoadGeometryData(data As IExtendedGeometryData, boneMap As IBoneMap)
        _value.LoadGeometry(data, boneMap, _package.Profile)
    End Sub


    Protected Overrides Function LoadMeshSections(package As IPackageAdapter, mesh As IMeshAdapter) As IEnumerable(Of IMeshSectionAdapter)
        Dim sections = New List(Of MeshSectionAdapter)
        For sectionIndex = 0 To _value.Sections.Count - 1
            Dim section = _value.Sections.Items(sectionIndex)
            ' Sections name their chunk; several sections may share one.
            Dim chunk = _value.Chunks.Items(section.ChunkIndex)
            Dim materialIndex = section.MaterialIndex
            ' The material reference is passed on as found, without the placeholder substitution
            ' done in GetMeshData.
            Dim material = mesh.GetMaterialReferences()(materialIndex)

            ' Counts start from the chunk's declared NumSoftVerts and NumRigidVerts; when explicit
            ' vertex lists exist, their sizes win and indexedGPU is set. For example, NumSoftVerts
            ' of 10 with 12 SoftVerts entries gives 12.
            Dim indexedGPU = False
            Dim softVertexCount = chunk.NumSoftVerts
            Dim rigidVertexCount = chunk.NumRigidVerts
            If chunk.RigidVerts.Count > 0 OrElse chunk.SoftVerts.Count > 0 Then
                indexedGPU = True
                softVertexCount = chunk.SoftVerts.Count
                rigidVertexCount = chunk.RigidVerts.Count
            End If
            ' Shadow casting is looked up per LOD and section index.
            Dim castShadow = _mesh.GetIsShadowEnabled(_lodIndex, sectionIndex)

            Dim meshSection = New MeshSectionAdapter(package, mesh, _lodIndex, sectionIndex, DoGetGeometryData(),
                                                     material, _adapterFactory, castShadow,
                                                     materialIndex,
                                                     rigidVertexCount, softVertexCount, indexedGPU)
            sections.Add(meshSection)
        Next

        Return sections
    End Function

End Class
End Namespace
