Namespace Packages.Objects.Meshes
    Public Class UVsView
    End Class
End Namespace
