' Describes an immutable byte range by its start offset, end offset and size. It can only be built
' through the shared factories, because the constructor is private. The end offset is derived from
' start and size by the Offsets helper. Containment, overlap and gap queries are also delegated to
' Offsets.
Namespace IO
    Public Class DataRange
        Implements IDataRange


        ''' <summary>
        ''' Both offsets are computed before the check, and the error message reports them. Any
        ''' negative size throws.
        ''' </summary>
        Private Sub New(startOffset As Long, size As Long)
            Me._startOffset = startOffset
            Me._endOffset = Offsets.GetEndOffset(startOffset, size)
            Me._size = size

            If size < 0 Then
                Throw New InvalidOperationException($"Invalid DataRange {Me._startOffset}-{Me._endOffset}. Diff = {Me._endOffset - Me._startOffset}")
            End If
        End Sub

        Public ReadOnly Property Offset As Long Implements IDataRange.Offset
            Get
                Return Me._startOffset
            End Get
        End Property

        Public ReadOnly Property EndOffset As Long Implements IDataRange.EndOffset
            Get
                Return Me._endOffset
            End Get
        End Property

        Public ReadOnly Property Size As Long Implements IDataRange.Size
            Get
                Return Me._size
            End Get
        End Property

        ''' <summary>
        ''' Only the start and end offsets are tested here; the stored size plays no part.
        ''' </summary>
        Public ReadOnly Property IsNull As Boolean Implements IDataRange.IsNull
            Get
                Return _startOffset = 0 AndAlso _endOffset = 0
            End Get
        End Property

        Public Function Contains(offset As Long) As Boolean Implements IDataRange.Contains
            Return Offsets.Contains(Me, offset)
        End Function

        Public Function Overlaps(dataRange As IDataRange) As Boolean Implements IDataRange.Overlaps
            Return Offsets.Overlaps(Me, dataRange)
        End Function

        Public Function GetGaps(dataRanges As IEnumerable(Of IDataRange)) As IEnumerable(Of IDataRange) Implements IDataRange.GetGaps
            Return Offsets.GetGaps(Me, dataRanges)
        End Function

        Public Overrides Function ToString() As String
            Return $"[{_startOffset}-{_endOffset}]{Size}b"
        End Function

        Public Shared Function FromSize(startOffset As Long, size As Long) As DataRange
            Return New DataRange(startOffset, size)
        End Function

        Public Shared Function FromOffsets(startOffset As Long, endOffset As Long) As DataRange
            ' Both offsets are inclusive: FromOffsets(10, 19) gives size 10, while FromOffsets(10,
            ' 8) gives size -1 and throws.
            Dim size As Long = endOffset - startOffset + 1
            Return New DataRange(startOffset, size)
        End Function

        ''' <summary>
        ''' Null uses start 0 and size 0, so whether IsNull is True depends on the end offset that
        ''' Offsets.GetEndOffset computes for that input.
        ''' </summary>
        Public Shared Function Null() As DataRange
            Return New DataRange(0, 0)
        End Function

        Private ReadOnly _startOffset As Long
        Private ReadOnly _endOffset As Long
        Private ReadOnly _size As Long

    End Class
End Namespace
