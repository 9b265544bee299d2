' Declares building a vertex's tangent space, with or without a stored binormal.
Imports UPK.Utils.Core.Meshes

Namespace Meshes
    Public Interface IUE3TangentSpaceFactory
        Function GetTangentSpace(vertexIndex As Integer, storesBinormal As Boolean) As UE3TangentSpace
    End Interface
End Namespace
