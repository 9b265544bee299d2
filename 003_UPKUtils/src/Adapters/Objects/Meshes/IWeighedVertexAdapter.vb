' Exposes a vertex index paired with a bone weight; both are settable.
Namespace Adapters.Objects.Meshes
Public Interface IWeighedVertexAdapter
    Property VertexIndex As Integer
    Property BoneWeight As Double
End Interface
End Namespace
