' Holds one package's texture and duplicate counts together with a recommendation text, as plain
' settable properties for a report.
Namespace Reports
Public Class PackageReport

    Public Property PackageName As String

    Public Property SingleTextureCount As Integer

    Public Property SingleDuplicateCount As Integer

    Public Property MultiInstanceCount As Integer

    Public Property MultiDuplicateCount As Integer

    Public Property Recommendation As String

End Class
End Namespace
