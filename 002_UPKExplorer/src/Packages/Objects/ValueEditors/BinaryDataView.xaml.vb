Imports System.Windows.Controls

Namespace Packages.Objects.ValueEditors

Partial Public Class BinaryDataView
    Inherits UserControl
End Class

End Namespace
