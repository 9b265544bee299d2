' Code-behind for the material LOD view; adds nothing to its XAML-generated class.
Namespace Meshes.UVs

    Public Class MaterialLODView

    End Class

End Namespace
