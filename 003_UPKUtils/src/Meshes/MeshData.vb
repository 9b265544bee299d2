' Pairs a mesh's extended geometry with an ordered collection of material references.
Imports UPK.Utils.Meshes
Namespace Meshes
Public Class MeshData
   Implements IMeshData

   Public Property IndexedMaterials As IEnumerable(Of Adapters.IObjectReferenceAdapter) Implements IMeshData.IndexedMaterials
   Public Property GeometryData As IExtendedGeometryData Implements IMeshData.GeometryData
End Class
End Namespace
