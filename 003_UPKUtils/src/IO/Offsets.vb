' Arithmetic for inclusive byte ranges, where the end offset is the last byte inside the range and
' not one past it, so every size/end conversion adds or subtracts one. GetGaps uses the overlap
' test to list the stretches of a parent range that no child range covers.
Namespace IO
	Public Class Offsets
		''' <summary>
		''' Counts the bytes after the range: with total size 100 and end offset 89, bytes 90 to 99
		''' remain, so 100 - 89 - 1 = 10.
		''' </summary>
		Public Shared Function GetRemainingSize(dataRange As UPK.Utils.IO.IDataRange, totalSize As Long) As Long
			Return totalSize - dataRange.EndOffset - 1
		End Function

		''' <summary>
		''' Inclusive bounds: offsets 10 to 19 give 19 - 10 + 1 = 10 bytes.
		''' </summary>
		Public Shared Function GetSize(startOffset As Long, endOffset As Long) As Long
			Return endOffset - startOffset + 1
		End Function

		''' <summary>
		''' Inverse of GetSize: start 10 with size 10 ends at 10 + 10 - 1 = 19.
		''' </summary>
		Public Shared Function GetEndOffset(startOffset As Long, size As Long) As Long
			Return startOffset + size - 1
		End Function

		Public Shared Function Contains(dataRange As UPK.Utils.IO.IDataRange, offset As Long) As Boolean
			Return offset >= dataRange.Offset AndAlso offset <= dataRange.EndOffset
		End Function

		Public Shared Function Overlaps(dataRange1 As UPK.Utils.IO.IDataRange, dataRange2 As UPK.Utils.IO.IDataRange) As Boolean
			' Testing each range's endpoints against the other catches partial overlap as well as
			' either range lying wholly inside the other.
			Return dataRange1.Contains(dataRange2.Offset) OrElse dataRange1.Contains(dataRange2.EndOffset) OrElse dataRange2.Contains(dataRange1.Offset) OrElse dataRange2.Contains(dataRange1.EndOffset)
		End Function

		Public Shared Function GetGaps(parent As UPK.Utils.IO.IDataRange, dataRanges As IEnumerable(Of UPK.Utils.IO.IDataRange)) As IEnumerable(Of UPK.Utils.IO.IDataRange)
			Dim gaps As New List(Of IDataRange)()

			' Only children touching the parent matter, sorted by start so one forward sweep finds
			' the holes; a child may begin before or end after the parent.
			Dim data As IDataRange() = dataRanges.Where(Function(x) parent.Overlaps(x)).OrderBy(Function(x) x.Offset).ToArray()

			If data.Any() Then
				Dim currentOffset As Long = parent.Offset

				For Each currData In data
					If currentOffset < currData.Offset Then
						gaps.Add(UPK.Utils.IO.DataRange.FromOffsets(currentOffset, currData.Offset - 1))
					End If

					' Max stops the cursor moving backward when a child sits inside an earlier
					' one: children 0..9 then 2..5 leave it at 10.
					currentOffset = Math.Max(currentOffset, currData.EndOffset + 1)
				Next

				If parent.EndOffset >= currentOffset Then
					gaps.Add(UPK.Utils.IO.DataRange.FromOffsets(currentOffset, parent.EndOffset))
				End If
			Else
				' With no overlapping child the whole parent is one gap.
				gaps.Add(parent)
			End If

			Return gaps
		End Function
	End Class
End Namespace
