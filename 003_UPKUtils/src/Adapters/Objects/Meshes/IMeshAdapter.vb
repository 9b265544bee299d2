' Mesh interfaces. A mesh object exposes bones, body setup, material references and LODs; each LOD
' exposes vertex format facts and geometry, and each section in a LOD exposes positions, indices,
' normals, UVs and its material. Edits on the mesh are addressed by a LOD index and a section
' index. Geometry can be loaded through the mesh with a LOD index or through a LOD adapter
' directly. Skeletal and static variants add bounds, and skeletal meshes also add origin, rotation
' and a settable radius.
Imports UPK.Utils.Adapters.Objects.Textures
Imports UPK.Utils.Core
Imports UPK.Utils.Core.Meshes
Imports UPK.Utils.IO
Imports UPK.Utils.Meshes

Namespace Adapters.Objects.Meshes
    Public Interface IMeshAdapter : Inherits IObjectAdapter
        Function GetBoneName() As INameAdapter
        Function GetSkeletonBoneNames() As IEnumerable(Of INameAdapter)
        Function GetBodySetupReference() As IObjectReferenceAdapter
        Function GetMaterialReferences() As IEnumerable(Of IObjectReferenceAdapter)
        Function GetUniqueMaterialReferences() As IEnumerable(Of IObjectReferenceAdapter)
        Function GetLODs() As IEnumerable(Of IMeshLODAdapter)
        ''' <summary>
        ''' The Boolean? result allows no value, so callers handle Nothing as well as True and
        ''' False.
        ''' </summary>
        Function GetIsShadowEnabled(lodIndex As Integer, sectionIndex As Integer) As Boolean?
        Function GetIndexedBones() As IEnumerable(Of IBone)
        ''' <summary>
        ''' Overloads adds a variant of IFileData's Read with a loadData flag, so implementers must
        ''' supply both Read methods.
        ''' </summary>
        Overloads Sub Read(reader As Utils.IO.Readers.IUBinaryReader, profile As PackageProfiles.IPackageProfile, loadData As Boolean)
        ''' <summary>
        ''' Takes the same data and bone map as the LOD-level LoadGeometryData, plus a LOD index and
        ''' a bone position update flag that the LOD-level form lacks.
        ''' </summary>
        Sub LoadGeometryData(lodIndex As Integer, data As IExtendedGeometryData, boneMap As IBoneMap, updateBonePositions As Boolean)
        ''' <summary>
        ''' materialIndex is nullable, while both the original and the new reference adapters are
        ''' always passed.
        ''' </summary>
        Sub UpdateMeshSectionMaterial(lodIndex As Integer, sectionIndex As Integer, materialIndex As Integer?, originalRef As IObjectReferenceAdapter, newRef As IObjectReferenceAdapter)
        Sub UpdateMeshSectionIsShadowEnabled(lodIndex As Integer, sectionIndex As Integer, isShadowEnabled As Boolean)
        Sub ResetUniqueMaterialReferences()
    End Interface

    Public Interface IMeshLODAdapter
        ReadOnly Property LODIndex As Integer
        ReadOnly Property VertexType As VertexType
        ReadOnly Property UVType As UVType
        ReadOnly Property NormalType As NormalType
        ReadOnly Property HasBinormals As Boolean
        ReadOnly Property UVSetCount As Integer
        ReadOnly Property VertexColorSetCount As Integer
        ReadOnly Property HasEdges As Boolean
        ReadOnly Property EdgeCount As Integer
        ''' <summary>
        ''' Unsigned, unlike the Integer triangle indices of a section.
        ''' </summary>
        ReadOnly Property MaxTriangleIndex As UInteger
        Function GetMaxVertexWeightCount() As Integer
        ''' <summary>
        ''' Takes a signed size difference, so a LOD's data can move either way.
        ''' </summary>
        Sub ShiftData(sizeDiff As Long)
        Function GetMeshData() As IMeshData
        Function GetGeometryData() As IGeometryData
        Sub LoadGeometryData(data As IExtendedGeometryData, boneMap As IBoneMap)
        Function GetMeshSections() As IEnumerable(Of IMeshSectionAdapter)
        Function ResolveTexture(materialRef As IObjectReferenceAdapter) As ITexture2DAdapter
    End Interface

    Public Interface IMeshSectionAdapter
        ReadOnly Property MaterialReference As IObjectReferenceAdapter
        ReadOnly Property Positions As IEnumerable(Of FVector)
        ReadOnly Property TriangleIndices As IEnumerable(Of Integer)
        ReadOnly Property VertexCount As Integer
        ReadOnly Property FaceCount As Integer
        ReadOnly Property Normals As IEnumerable(Of FVector)
        Function GetUVs(index As Integer) As IEnumerable(Of Core.Meshes.FMeshUVFloat)
        ReadOnly Property IsShadowEnabled As Boolean?
        ''' <summary>
        ''' These section facts are all nullable, so any of them may be missing for a section.
        ''' </summary>
        ReadOnly Property StoresSoftAndRigidVertices As Boolean?
        ReadOnly Property RigidVertexCount As Integer?
        ReadOnly Property SoftVertexCount As Integer?
        ReadOnly Property MaterialIndex As Integer?
        Function ResolveMaterial() As DiffuseMaterialResolvers.ResolvingResult
        ''' <summary>
        ''' A section's material is updated from a raw integer reference, whereas the mesh-level
        ''' UpdateMeshSectionMaterial takes reference adapters.
        ''' </summary>
        Sub UpdateMaterial(ref As Integer)
        Sub UpdateIsShadowEnabled(value As Boolean)
    End Interface

    Public Interface ISkeletalMeshAdapter : Inherits IMeshAdapter
        ReadOnly Property Offset As FVector
        ReadOnly Property MeshOrigin As FVector
        ReadOnly Property MeshRotation As FRotator
        ''' <summary>
        ''' Radius is the only settable member of the skeletal mesh interface; HasRadius is reported
        ''' separately.
        ''' </summary>
        Property Radius As Single
        ReadOnly Property HasRadius As Boolean
        ReadOnly Property Bounds As FBoxSphereBounds
    End Interface

    ''' <summary>
    ''' Static meshes add only bounds to the mesh interface.
    ''' </summary>
    Public Interface IStaticMeshAdapter : Inherits IMeshAdapter
        ReadOnly Property Bounds As FBoxSphereBounds
    End Interface
End Namespace
