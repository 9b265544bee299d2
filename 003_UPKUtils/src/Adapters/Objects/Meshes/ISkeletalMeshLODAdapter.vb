Namespace Adapters.Objects.Meshes
''' <summary>
''' One level of detail of a skeletal mesh.
''' </summary>
Public Interface ISkeletalMeshLODAdapter : Inherits IMeshLODAdapter
    ''' <summary>
    ''' Drops the cached mesh and geometry data, so the next request rebuilds them.
    ''' </summary>
    Sub ClearGeometryData()
End Interface
End Namespace
