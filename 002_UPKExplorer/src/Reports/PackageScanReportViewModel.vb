' Holds a dialog's title and its package scan results and exposes both read-only. Disposal drops
' the results reference before the base disposal runs.
Imports EVBENIA.Presentation.Dialogs

Namespace Reports
Public Class PackageScanReportViewModel
    Inherits DialogViewModelBase

    Private _Title As String
    Private _PackageReports As IEnumerable(Of PackageScanResult)

    Public Sub New(title As String, packageReports As IEnumerable(Of PackageScanResult))
        MyBase.New(False)
        _Title = title
        _PackageReports = packageReports
    End Sub
    Public ReadOnly Property Title As String
        Get
            Return _Title
        End Get
    End Property
    Public ReadOnly Property PackageReports As IEnumerable(Of PackageScanResult)
        Get
            Return _PackageReports
        End Get
    End Property
    Protected Overrides Sub OnDispose()
        ' Releases the results so the disposed dialog no longer keeps them alive.
        _PackageReports = Nothing
        MyBase.OnDispose()
    End Sub
End Class
End Namespace
