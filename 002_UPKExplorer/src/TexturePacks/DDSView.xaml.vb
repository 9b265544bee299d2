' Code-behind for the DDS view, which adds no logic of its own.
Namespace TexturePacks
Public Class DDSView

End Class
End Namespace
