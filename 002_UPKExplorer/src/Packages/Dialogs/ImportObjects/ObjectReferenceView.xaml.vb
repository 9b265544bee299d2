' Declares the single object reference view class, with no members of its own.
Namespace Packages.Dialogs.ImportObjects
    Public Class ObjectReferenceView

    End Class

End Namespace
