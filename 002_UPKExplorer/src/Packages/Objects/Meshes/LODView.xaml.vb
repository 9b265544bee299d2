' Declares the LOD view class, which adds no members or behavior of its own.
Namespace Packages.Objects.Meshes
    Public Class LODView
    End Class
End Namespace
