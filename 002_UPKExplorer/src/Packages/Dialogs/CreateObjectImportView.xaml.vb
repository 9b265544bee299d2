' Declares a user control with no code of its own beyond its base.
Imports System.Windows.Controls

Namespace Packages.Dialogs
Public Class CreateObjectImportView : Inherits UserControl

End Class
End Namespace
