' Code-behind for a WPF user control that adds nothing to UserControl.
Imports System.Windows.Controls

Namespace Reports
Public Class PackageScanReportView : Inherits UserControl
End Class
End Namespace
