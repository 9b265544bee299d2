' Represents one level of detail of a mesh: it keeps the package, the owning mesh and its LOD
' index, and lazily caches the mesh data, geometry data and section adapters that derived classes
' produce through the protected hooks. Callers, including the interface members, reach those
' caches through the public Do* methods and GetMeshSections, so each value is built once and then
' reused. DoLoadGeometryData writes new geometry through the derived hook and then drops all three
' caches, so the next read rebuilds them from the updated data. Geometry is taken from the cached
' mesh data when that already exists; otherwise a fresh GeometryData is assembled with the owning
' mesh's indexed bones.
Namespace Adapters.Objects.Meshes

#Region "Class MeshLODBase"

    Public MustInherit Class MeshLODAdapterBase
        Implements IMeshLODAdapter

#Region "Fields"

        Protected ReadOnly _adapterFactory As IAdapterFactory
        Protected ReadOnly _package As IPackageAdapter
        Protected ReadOnly _mesh As IMeshAdapter
        Protected ReadOnly _lodIndex As Integer
        ''' <summary>
        ''' Cached section adapters; Nothing means not yet built, or cleared by DoLoadGeometryData,
        ''' and the next GetMeshSections rebuilds them.
        ''' </summary>
        Protected _meshSections As IEnumerable(Of IMeshSectionAdapter)
        ''' <summary>
        ''' Cached result of GetMeshData; once set, DoGetGeometryData takes its GeometryData instead
        ''' of building its own.
        ''' </summary>
        Protected _meshData As Utils.Meshes.IMeshData
        Protected _geometryData As Utils.Meshes.IGeometryData

#End Region

#Region "Constructors"

        Public Sub New(
            package As IPackageAdapter,
            mesh As IMeshAdapter,
            lodIndex As Integer,
            adapterFactory As IAdapterFactory)

            _package = package
            _mesh = mesh
            _lodIndex = lodIndex
            _adapterFactory = adapterFactory

        End Sub

#End Region

#Region "Properties"

        Public ReadOnly Property LODIndex As Integer Implements IMeshLODAdapter.LODIndex
            Get
                Return _lodIndex
            End Get
        End Property

#End Region

#Region "Methods"

        ''' <summary>
        ''' Writes first and clears afterwards, because caches kept past the write would still
        ''' describe the old geometry, sections and triangle counts.
        ''' </summary>
        Public Sub DoLoadGeometryData(data As Utils.Meshes.IExtendedGeometryData, boneMap As Utils.Meshes.IBoneMap)
            LoadGeometryData(data, boneMap)

            _meshData = Nothing
            _geometryData = Nothing

            _meshSections = Nothing
        End Sub

        ''' <summary>
        ''' The mesh adapter's LoadGeometryData calls this interface member, so it is routed through
        ''' DoLoadGeometryData to make sure the caches are invalidated on that path too.
        ''' </summary>
        Private Sub IMeshLODAdapter_LoadGeometryData(data As Utils.Meshes.IExtendedGeometryData, boneMap As Utils.Meshes.IBoneMap) Implements IMeshLODAdapter.LoadGeometryData
            DoLoadGeometryData(data, boneMap)
        End Sub

        Public Function DoGetMeshData() As Utils.Meshes.IMeshData
            If _meshData Is Nothing Then
                _meshData = GetMeshData()
            End If

            Return _meshData
        End Function

        Private Function IMeshLODAdapter_GetMeshData() As Utils.Meshes.IMeshData Implements IMeshLODAdapter.GetMeshData
            Return DoGetMeshData()
        End Function

        ''' <summary>
        ''' Reads prefer the mesh-data path so both caches describe the same geometry; only without
        ''' mesh data is a separate GeometryData assembled.
        ''' </summary>
        Public Function DoGetGeometryData() As Utils.Meshes.IGeometryData
            If _geometryData Is Nothing Then

                If _meshData Is Nothing Then
                    Dim geometryData = New Utils.Meshes.GeometryData()
                    ' Bones come from the owning mesh, not from this LOD's hook, and are set on
                    ' the new object before the LOD's own geometry is merged in.
                    geometryData.Bones = _mesh.GetIndexedBones()

                    geometryData.MergeGeometry(GetGeometryData())

                    _geometryData = geometryData
                Else
                    _geometryData = _meshData.GeometryData
                End If

            End If

            Return _geometryData
        End Function

        Private Function IMeshLODAdapter_GetGeometryData() As Utils.Meshes.IGeometryData Implements IMeshLODAdapter.GetGeometryData
            Return DoGetGeometryData()
        End Function

        ''' <summary>
        ''' The mesh's GetUniqueMaterialReferences walks these cached sections, so a material
        ''' changed on a section object is visible there without rebuilding.
        ''' </summary>
        Public Function GetMeshSections() As IEnumerable(Of IMeshSectionAdapter) Implements IMeshLODAdapter.GetMeshSections

            If _meshSections Is Nothing Then
                _meshSections = LoadMeshSections(_package, _mesh)
            End If

            Return _meshSections
        End Function

        ''' <summary>
        ''' A new MaterialRegistry is created on every call, so no resolving state is shared between
        ''' calls; only the texture part of the result is returned.
        ''' </summary>
        Public Function ResolveTexture(materialRef As IObjectReferenceAdapter) As Textures.ITexture2DAdapter Implements IMeshLODAdapter.ResolveTexture
            Dim resolvingResult = DiffuseMaterialResolvers.MaterialResolver.ResolveDiffuseTexture(_package, materialRef, New DiffuseMaterialResolvers.MaterialRegistry())

            Return resolvingResult.Texture
        End Function

#End Region

#Region "Abstract Methods"

        Public MustOverride ReadOnly Property VertexType As UPK.Utils.Core.Meshes.VertexType Implements Meshes.IMeshLODAdapter.VertexType
        Public MustOverride ReadOnly Property UVType As Core.Meshes.UVType Implements Meshes.IMeshLODAdapter.UVType
        Public MustOverride ReadOnly Property NormalType As Core.Meshes.NormalType Implements Meshes.IMeshLODAdapter.NormalType

        Public MustOverride ReadOnly Property HasBinormals As Boolean Implements Meshes.IMeshLODAdapter.HasBinormals

        Public MustOverride ReadOnly Property UVSetCount As Integer Implements Meshes.IMeshLODAdapter.UVSetCount
        Public MustOverride ReadOnly Property VertexColorSetCount As Integer Implements Meshes.IMeshLODAdapter.VertexColorSetCount

        Public MustOverride ReadOnly Property HasEdges As Boolean Implements Meshes.IMeshLODAdapter.HasEdges
        Public MustOverride ReadOnly Property EdgeCount As Integer Implements Meshes.IMeshLODAdapter.EdgeCount

        Public MustOverride ReadOnly Property MaxTriangleIndex As UInteger Implements Meshes.IMeshLODAdapter.MaxTriangleIndex

        ''' <summary>
        ''' The mesh adapter calls this with a signed byte difference when data stored before this
        ''' LOD grew or shrank.
        ''' </summary>
        Public MustOverride Sub ShiftData(sizeDiff As Long) Implements Meshes.IMeshLODAdapter.ShiftData
        Public MustOverride Function GetMaxVertexWeightCount() As Integer Implements Meshes.IMeshLODAdapter.GetMaxVertexWeightCount

        Protected MustOverride Sub LoadGeometryData(data As Utils.Meshes.IExtendedGeometryData, boneMap As Utils.Meshes.IBoneMap)

        Protected MustOverride Function GetMeshData() As Utils.Meshes.IMeshData
        Protected MustOverride Function GetGeometryData() As Utils.Meshes.IGeometryData
        Protected MustOverride Function LoadMeshSections(package As IPackageAdapter, mesh As IMeshAdapter) As IEnumerable(Of IMeshSectionAdapter)

#End Region

    End Class

#End Region

End Namespace
