Namespace Meshes
    ''' <summary>
    ''' Every property has a setter and takes a whole sequence, so an implementation can be given
    ''' new collections rather than having items edited in place.
    ''' </summary>
    Public Interface IGeometryData

#Region "Properties"
        Property Bones As IEnumerable(Of IBone)
        Property Vertices As IEnumerable(Of Core.FVector)
        Property TriangleIndices As IEnumerable(Of Integer)
        Property Normals As IEnumerable(Of Core.FVector)
        Property UVs As IReadOnlyDictionary(Of Integer, IEnumerable(Of Core.Meshes.FMeshUVFloat))
        ''' <summary>
        ''' Per-section triangle and vertex counts are separate sequences, and nothing here ties
        ''' their lengths to each other.
        ''' </summary>
        Property SectionTriangleCounts As IEnumerable(Of Integer)
        Property SectionVertexCounts As IEnumerable(Of Integer)
#End Region

#Region "Methods"
        ''' <summary>
        ''' IExtendedGeometryData adds an overload that takes IExtendedGeometryData.
        ''' </summary>
        Sub MergeGeometry(value As IGeometryData)
#End Region

    End Interface
End Namespace
