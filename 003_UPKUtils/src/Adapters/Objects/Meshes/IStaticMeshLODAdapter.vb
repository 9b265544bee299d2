Namespace Adapters.Objects.Meshes
''' <summary>
''' One level of detail of a static mesh.
''' </summary>
Public Interface IStaticMeshLODAdapter : Inherits IMeshLODAdapter
End Interface
End Namespace
