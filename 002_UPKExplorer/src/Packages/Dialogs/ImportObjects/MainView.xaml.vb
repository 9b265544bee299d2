' Code-behind for the import-objects dialog view; it adds no logic.
Namespace Packages.Dialogs.ImportObjects
Public Class MainView

End Class
End Namespace
