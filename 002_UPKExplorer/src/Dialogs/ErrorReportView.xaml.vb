' Error-report dialog whose view model passes the title, two column names and key/value error
' pairs unchanged to its base class.
Namespace Dialogs
Public Class ErrorReportView

End Class

Public Class ErrorReportViewModel
    Inherits EVBENIA.Presentation.Dialogs.ErrorsViewModel

    Public Sub New(ByVal title As String, ByVal keyName As String, ByVal valueName As String, ByVal errors As IEnumerable(Of KeyValuePair(Of String, String)))
        MyBase.New(title, keyName, valueName, errors)
    End Sub

End Class
End Namespace
