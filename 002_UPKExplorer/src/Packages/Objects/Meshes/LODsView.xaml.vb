' Declares the LODs list view class, which adds no members or behavior of its own.
Namespace Packages.Objects.Meshes
    Public Class LODsView
    End Class
End Namespace
