Imports System.Windows.Controls

Namespace Packages.Objects.Properties

Partial Public Class PropertyInfoView
    Inherits UserControl
End Class

End Namespace
