Imports System.Windows.Controls

Namespace Packages.Objects.ValueEditors
Partial Public Class ValueEditorContentControl
    Inherits ContentControl
End Class
End Namespace
