' Declares progress reporting: start with a message and an optional total, report progress, then
' go idle; IsCancelling lets loops stop early.
Namespace Services
    Public Interface IBusynessService

        ReadOnly Property IsBusy As Boolean
        ReadOnly Property IsCancelling As Boolean
        Sub SetBusyness(ByVal message As String)
        Sub SetBusyness(ByVal message As String, ByVal count As Integer)
        Sub SetProgress(ByVal value As Integer, Optional ByVal name As String = Nothing)
        Sub SetIdleness()

    End Interface
End Namespace
