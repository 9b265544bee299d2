' Declares the FilterTitleView class in the TextureCollections namespace, with no members of its
' own.
Namespace TextureCollections
Public Class FilterTitleView

End Class
End Namespace
