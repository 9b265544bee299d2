' Declares the FilterView class in the TextureCollections namespace, with no members of its own.
Namespace TextureCollections
Public Class FilterView


End Class
End Namespace
