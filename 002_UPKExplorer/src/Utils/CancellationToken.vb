' A settable flag that callers share to signal and check cancellation.
Namespace Utils
Public Class CancellationToken

   Public Sub New()
   End Sub

   Public Property IsCancelled As Boolean

End Class
End Namespace
