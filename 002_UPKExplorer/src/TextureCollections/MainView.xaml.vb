' Declares the MainView class in the TextureCollections namespace, with no members of its own.
Namespace TextureCollections
Public Class MainView

End Class
End Namespace
