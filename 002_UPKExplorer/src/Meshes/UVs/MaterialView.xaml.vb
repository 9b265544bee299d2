Namespace Meshes.UVs
Public Class MaterialView
End Class
End Namespace
