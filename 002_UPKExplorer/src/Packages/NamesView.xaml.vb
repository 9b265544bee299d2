' Declares the names view class, which has no members of its own.
Namespace Packages
Public Class NamesView

End Class
End Namespace
