' Declares the textures view class, which adds no members or behavior of its own.
Namespace Packages.Objects.Materials
    Public Class TexturesView
    End Class
End Namespace
