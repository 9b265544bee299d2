' Declares the materials view class, which adds no members or behavior of its own.
Namespace Packages.Objects.Meshes
    Public Class MaterialsView
    End Class
End Namespace
