Namespace Packages.Objects.ValueEditors.Structures
Partial Public Class UnknownDataView
End Class
End Namespace
