''' <summary>
''' Declares the UnknownDataView class; this declaration adds no members.
''' </summary>
Public Class UnknownDataView
End Class
