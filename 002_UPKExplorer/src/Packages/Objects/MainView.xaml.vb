' Code-behind class for the main objects view user control.
Imports System.Windows.Controls

Namespace Packages.Objects
Public Class MainView
    Inherits UserControl
End Class
End Namespace
