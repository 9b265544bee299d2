Namespace BinaryExports
    ''' <summary>
    ''' Pairs a source name index with the index that should replace it; ReferenceRemapper looks
    ''' these pairs up by SourceIndex and returns TargetIndex.
    ''' </summary>
    Public Class NameEntryRemapping

        Private _SourceIndex As Integer
        Private _TargetIndex As Integer

        Public Sub New(sourceIndex As Integer, targetIndex As Integer)
            Me._SourceIndex = sourceIndex
            Me._TargetIndex = targetIndex
        End Sub

        Public ReadOnly Property SourceIndex As Integer
            Get
                Return _SourceIndex
            End Get
        End Property

        Public ReadOnly Property TargetIndex As Integer
            Get
                Return _TargetIndex
            End Get
        End Property
    End Class
End Namespace
