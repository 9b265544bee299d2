' Declares the code-behind class for the texture properties view; it adds no members.
Namespace Textures
Public Class PropertiesView

End Class
End Namespace
