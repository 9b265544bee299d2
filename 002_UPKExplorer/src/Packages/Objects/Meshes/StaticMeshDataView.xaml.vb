' Declares the static mesh data view class, which adds no members or behavior of its own.
Namespace Packages.Objects.Meshes
    Public Class StaticMeshDataView
    End Class
End Namespace
