' Declares the skeletal mesh data view class, which adds no members or behavior of its own.
Namespace Packages.Objects.Meshes
    Public Class SkeletalMeshDataView
    End Class
End Namespace
