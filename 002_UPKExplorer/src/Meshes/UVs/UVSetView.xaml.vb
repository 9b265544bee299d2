Namespace Meshes.UVs
Public Class UVSetView
End Class
End Namespace
