' Declares the object collection main view class, which has no members of its own.
Namespace Packages.ObjectCollection
Public Class MainView

End Class
End Namespace
