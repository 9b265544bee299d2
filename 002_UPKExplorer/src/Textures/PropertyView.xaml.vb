Namespace Textures
Public Class PropertyView

End Class
End Namespace
