Namespace Reports
Partial Public Class DuplicateIdReportView

End Class
End Namespace
