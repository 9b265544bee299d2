Imports System.Windows.Controls

Namespace Packages.Objects
Partial Public Class NamedEditableValueView
    Inherits UserControl
End Class
End Namespace
