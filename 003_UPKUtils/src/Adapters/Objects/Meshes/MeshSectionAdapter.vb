' Describes one section of one LOD. At construction it slices this section's triangle indices out
' of the LOD-wide geometry, while vertices, normals and UVs are handed out as the whole LOD's
' arrays. Material and shadow edits are passed on to the owning mesh: UpdateMaterial builds a new
' reference, clears the mesh's cached unique-material list and asks the mesh to rewrite the
' section. UpdateIsShadowEnabled writes through the mesh's per-section shadow-casting property.
Namespace Adapters.Objects.Meshes

#Region "Class MeshSectionAdapter"

    Public Class MeshSectionAdapter
        Implements IMeshSectionAdapter

#Region "Fields"

        Private ReadOnly _lodIndex As Integer
        Private ReadOnly _sectionIndex As Integer

        Private ReadOnly _mesh As IMeshAdapter
        ''' <summary>
        ''' Never reassigned, so every UpdateMeshSectionMaterial call receives the reference read at
        ''' construction, not the one from the previous update.
        ''' </summary>
        Private ReadOnly _originalMaterialRef As IObjectReferenceAdapter
        Private _materialRef As IObjectReferenceAdapter

        Private ReadOnly _geometry As Utils.Meshes.IGeometryData
        Private ReadOnly _triangleIndices As IEnumerable(Of Integer)

        Private ReadOnly _package As IPackageAdapter
        Private ReadOnly _adapterFactory As IAdapterFactory

        Private ReadOnly _vertexCount As Integer
        Private ReadOnly _faceCount As Integer

        ''' <summary>
        ''' Stays Nothing unless the extended constructor supplied it.
        ''' </summary>
        Private _materialIndex As Integer?
        ''' <summary>
        ''' Nothing when the mesh had no shadow flag for this section; UpdateIsShadowEnabled then
        ''' does nothing.
        ''' </summary>
        Private _isShadowEnabled As Boolean?

        ''' <summary>
        ''' These three are set only by the extended constructor; with the shorter one they stay
        ''' False and 0, so the nullable properties report those values rather than Nothing.
        ''' </summary>
        Private ReadOnly _storesSoftAndRigidVertices As Boolean
        Private ReadOnly _rigidVertexCount As Integer
        Private ReadOnly _softVertexCount As Integer

#End Region

#Region "Constructors"

        Public Sub New(
            package As IPackageAdapter,
            mesh As IMeshAdapter,
            lodIndex As Integer,
            sectionIndex As Integer,
            geometry As Utils.Meshes.IGeometryData,
            materialRef As IObjectReferenceAdapter,
            adapterFactory As IAdapterFactory,
            isShadowEnabled As Boolean?)
            _mesh = mesh
            _lodIndex = lodIndex
            _sectionIndex = sectionIndex
            _geometry = geometry
            _package = package
            _originalMaterialRef = materialRef
            _materialRef = materialRef
            _adapterFactory = adapterFactory

            ' Triangles of earlier sections are skipped, three indices each: with counts {4, 2, 3}
            ' and sectionIndex 2 the start is 6 triangles, so 18 indices are skipped and 9 are
            ' taken.
            Dim triangleStartIndex = geometry.SectionTriangleCounts.Take(sectionIndex).Sum()

            ' The indices are not re-based, so they still point into the whole LOD's vertex list
            ' returned by Positions.
            _triangleIndices = geometry.TriangleIndices.Skip(triangleStartIndex * 3).Take(geometry.SectionTriangleCounts(sectionIndex) * 3).ToArray()


            ' sectionIndex must be valid for both SectionVertexCounts and SectionTriangleCounts.
            _vertexCount = geometry.SectionVertexCounts(sectionIndex)
            _faceCount = geometry.SectionTriangleCounts(sectionIndex)
            _isShadowEnabled = isShadowEnabled
        End Sub

        Public Sub New(
            package As IPackageAdapter,
            mesh As IMeshAdapter,
            lodIndex As Integer,
            sectionIndex As Integer,
            geometry As Utils.Meshes.IGeometryData,
            materialRef As IObjectReferenceAdapter,
            adapterFactory As IAdapterFactory,
            isShadowEnabled As Boolean?,
            materialIndex As Integer,
            rigidVertexCount As Integer,
            softVertexCount As Integer,
            storesVertices As Boolean)
            ' Chains to the shorter constructor so the triangle slice and the shared fields are
            ' set before the extra counts are stored.
            Me.New(
                package,
                mesh,
                lodIndex,
                sectionIndex,
                geometry,
                materialRef,
                adapterFactory,
                isShadowEnabled)
            _materialIndex = materialIndex
            _rigidVertexCount = rigidVertexCount
            _softVertexCount = softVertexCount
            _storesSoftAndRigidVertices = storesVertices
        End Sub

#End Region

#Region "Properties"

        Public ReadOnly Property Positions As IEnumerable(Of Core.FVector) Implements IMeshSectionAdapter.Positions
            Get
                ' The whole LOD's vertex list, not just this section's vertices.
                Return _geometry.Vertices
            End Get
        End Property

        Public ReadOnly Property TriangleIndices As IEnumerable(Of Integer) Implements IMeshSectionAdapter.TriangleIndices
            Get
                Return _triangleIndices
            End Get
        End Property

        Public ReadOnly Property MaterialReference As IObjectReferenceAdapter Implements IMeshSectionAdapter.MaterialReference
            Get
                Return _materialRef
            End Get
        End Property

        Public ReadOnly Property Normals As IEnumerable(Of Core.FVector) Implements IMeshSectionAdapter.Normals
            Get
                Return _geometry.Normals
            End Get
        End Property

        Public ReadOnly Property MaterialIndex As Integer? Implements IMeshSectionAdapter.MaterialIndex
            Get
                Return _materialIndex
            End Get
        End Property

        Public ReadOnly Property IsShadowEnabled As Boolean? Implements IMeshSectionAdapter.IsShadowEnabled
            Get
                Return _isShadowEnabled
            End Get
        End Property

        Public ReadOnly Property VertexCount As Integer Implements IMeshSectionAdapter.VertexCount
            Get
                Return _vertexCount
            End Get
        End Property

        Public ReadOnly Property FaceCount As Integer Implements IMeshSectionAdapter.FaceCount
            Get
                Return _faceCount
            End Get
        End Property

        Public ReadOnly Property StoresSoftAndRigidVertices As Boolean? Implements IMeshSectionAdapter.StoresSoftAndRigidVertices
            Get
                Return _storesSoftAndRigidVertices
            End Get
        End Property

        Public ReadOnly Property RigidVertexCount As Integer? Implements IMeshSectionAdapter.RigidVertexCount
            Get
                Return _rigidVertexCount
            End Get
        End Property

        Public ReadOnly Property SoftVertexCount As Integer? Implements IMeshSectionAdapter.SoftVertexCount
            Get
                Return _softVertexCount
            End Get
        End Property

#End Region

#Region "Methods"

        ''' <summary>
        ''' index selects the UV set; like Positions, it covers the whole LOD.
        ''' </summary>
        Public Function GetUVs(index As Integer) As IEnumerable(Of Core.Meshes.FMeshUVFloat) Implements IMeshSectionAdapter.GetUVs
            Return _geometry.UVs(index)
        End Function

        ''' <summary>
        ''' Resolves with a new MaterialRegistry on every call and returns the full result,
        ''' including the reference type.
        ''' </summary>
        Public Function ResolveMaterial() As DiffuseMaterialResolvers.ResolvingResult Implements IMeshSectionAdapter.ResolveMaterial
            Dim resolvingResult = DiffuseMaterialResolvers.MaterialResolver.ResolveDiffuseTexture(_package, _materialRef, New DiffuseMaterialResolvers.MaterialRegistry())

            If resolvingResult.ReferenceType = ReferenceType.Export Then
                Dim mat = resolvingResult.Texture
            End If

            Return resolvingResult
        End Function

        Public Sub UpdateMaterial(ref As Integer) Implements IMeshSectionAdapter.UpdateMaterial
            ' Builds the new reference from the raw integer; the original reference stays in
            ' _originalMaterialRef.
            _materialRef = _adapterFactory.CreateObjectReferenceAdapter(Core.UObjectReference.Create(ref))

            ' Cleared even when no adapter was created, so the next GetUniqueMaterialReferences
            ' scans the sections again and picks up this section's new reference.
            _mesh.ResetUniqueMaterialReferences()

            ' The mesh is rewritten only when the factory returned an adapter.
            If _materialRef IsNot Nothing Then
                _mesh.UpdateMeshSectionMaterial(_lodIndex, _sectionIndex, _materialIndex, _originalMaterialRef, _materialRef)
            End If
        End Sub

        Public Sub UpdateIsShadowEnabled(value As Boolean) Implements IMeshSectionAdapter.UpdateIsShadowEnabled

            ' Only sections that had a shadow flag at construction can change it; the mesh then
            ' writes 1 or 0 into the LOD's bEnableShadowCasting bytes and silently skips indices
            ' beyond that array.
            If _isShadowEnabled.HasValue Then
                _isShadowEnabled = value
                _mesh.UpdateMeshSectionIsShadowEnabled(_lodIndex, _sectionIndex, _isShadowEnabled.Value)
            End If

        End Sub

#End Region

    End Class

#End Region

End Namespace
