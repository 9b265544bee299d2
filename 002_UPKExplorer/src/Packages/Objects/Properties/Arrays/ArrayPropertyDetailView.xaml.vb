Imports System.Windows.Controls

Namespace Packages.Objects.Properties.Arrays
Partial Public Class ArrayPropertyDetailView
    Inherits UserControl
End Class
End Namespace
