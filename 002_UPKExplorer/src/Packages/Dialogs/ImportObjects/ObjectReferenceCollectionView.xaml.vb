' Declares the object reference collection view class, with no members of its own.
Namespace Packages.Dialogs.ImportObjects
    Public Class ObjectReferenceCollectionView

    End Class
End Namespace
