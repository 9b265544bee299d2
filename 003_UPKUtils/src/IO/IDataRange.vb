' Declares a data range as an offset plus a size. It offers a null test, containment of an offset,
' overlap with another range and the gaps computed against a set of ranges.
Namespace IO
    Public Interface IDataRange
        Inherits IOffset

#Region "Properties"
        ReadOnly Property IsNull As Boolean
        ''' <summary>
        ''' Exclusive end, Offset + Size.
        ''' </summary>
        ReadOnly Property EndOffset As Long
        ReadOnly Property Size As Long
#End Region

#Region "Methods"
        Function Contains(offset As Long) As Boolean
        Function Overlaps(dataRange As IDataRange) As Boolean
        Function GetGaps(dataRanges As IEnumerable(Of IDataRange)) As IEnumerable(Of IDataRange)
#End Region

    End Interface
End Namespace
