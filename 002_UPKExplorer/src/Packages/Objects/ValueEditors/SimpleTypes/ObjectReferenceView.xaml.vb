' Declares the ObjectReferenceView class, which has no members of its own here.
Namespace Packages.Objects.ValueEditors.SimpleTypes
    Public Class ObjectReferenceView

    End Class
End Namespace
