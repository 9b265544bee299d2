' Code-behind for the UVs main view; adds nothing to its XAML-generated class.
Namespace Meshes.UVs

    Public Class MainView

    End Class

End Namespace
