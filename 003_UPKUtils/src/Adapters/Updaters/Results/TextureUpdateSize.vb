' Records a texture's size before and after an update. SizeDiff is original minus updated, so it
' is positive when the data shrank: 100 and 60 give 40.
Namespace Adapters.Updaters.Results
    Public Class TextureUpdateSize
        Public ReadOnly Property OriginalSize As Integer
        Public ReadOnly Property UpdatedSize As Integer

        Public ReadOnly Property SizeDiff As Integer
            Get
                Return OriginalSize - UpdatedSize
            End Get
        End Property

        Public Sub New(originalSize As Integer, updatedSize As Integer)
            _OriginalSize = originalSize
            _UpdatedSize = updatedSize
        End Sub
    End Class
End Namespace
