' Declares the NameView class, which has no members of its own here.
Namespace Packages.Objects.ValueEditors.SimpleTypes
    Public Class NameView

    End Class
End Namespace
