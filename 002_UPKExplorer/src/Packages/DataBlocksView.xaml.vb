Imports System.Windows.Controls

Namespace Packages
Partial Public Class DataBlocksView : Inherits UserControl

End Class
End Namespace
