' Holds shared progress state for an export run. IncrementImageCount raises CountUpdated after
' every step, and NotifyStartPdfExport signals the PDF phase. IsCancelling is a plain flag that
' callers set and poll.
Imports UPK.Utils

Namespace Utils
    Public Class ProcessingToken
        Private _imageCount As Integer = 0

        Public Event CountUpdated As EventHandler
        Public Event PdfExportStarted As EventHandler

        Public ReadOnly Property Count As Integer
            Get
                Return _imageCount
            End Get
        End Property

        Public Property IsCancelling As Boolean

        Public Sub IncrementImageCount()
            _imageCount += 1
            If CountUpdatedEvent IsNot Nothing Then
                RaiseEvent CountUpdated(Me, EventArgs.Empty)
            End If
        End Sub

        Public Sub NotifyStartPdfExport()
            If PdfExportStartedEvent IsNot Nothing Then
                RaiseEvent PdfExportStarted(Me, EventArgs.Empty)
            End If
        End Sub


        ''' <summary>
        ''' Resets the count without raising CountUpdated.
        ''' </summary>
        Public Sub ResetImageCount()
            _imageCount = 0
        End Sub
    End Class

End Namespace
