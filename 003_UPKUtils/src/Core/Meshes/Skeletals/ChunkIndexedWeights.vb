Namespace Core.Meshes.Skeletals
    ''' <summary>
    ''' Chunk indices and weights are kept as parallel lists of equal length, one pair per non-zero
    ''' weight.
    ''' </summary>
    Public Class ChunkIndexedWeights
        Private ReadOnly _boneChunkIndices As New List(Of Byte)()
        Private ReadOnly _boneWeights As New List(Of Byte)()

        ' Keep track of the vertex the weights belong to
        Private _VertexIndex As Int32

        Public Sub New(vertexIndex As Int32)
            Me._VertexIndex = vertexIndex
        End Sub

        Public ReadOnly Property VertexIndex() As Int32
            Get
                Return _VertexIndex
            End Get
        End Property

        ' Add a bone and weight to the lists and keep track of the bone index
        Public Sub AddValue(chunkIndex As Byte, weight As Byte)
            ' Dropping zero weights keeps both lists in step, and IsSoft and HasWeights count only
            ' real influences.
            If weight > 0 Then
                _boneChunkIndices.Add(chunkIndex)
                _boneWeights.Add(weight)
            End If
        End Sub

        ' Returns whether the vertex has more than one weight
        Public ReadOnly Property IsSoft() As Boolean
            Get
                Return _boneWeights.Count > 1
            End Get
        End Property

        ' Checks if a weight exists at the target index
        Public Function HasWeights(index As Integer) As Boolean
            Return index < _boneWeights.Count
        End Function

        ' Get a fixed size array of chunk indices between the two values provided
        '    missing values are filled with 0 bytes
        Public Function GetBoneChunkIndices(minIndex As Int32, maxIndex As Int32) As Byte()
            Return GetFixedArray(_boneChunkIndices, minIndex, maxIndex)
        End Function

        ' Get a fixed size array of weights between the two values provided
        '   all missing values are filled with 0 bytes
        Public Function GetBoneWeights(minIndex As Int32, maxIndex As Int32) As Byte()
            Return GetFixedArray(_boneWeights, minIndex, maxIndex)
        End Function

        Private Function GetFixedArray(values As IEnumerable(Of Byte), minIndex As Int32, maxIndex As Int32) As Byte()
            ' With no values this is -1, so every requested slot becomes padding.
            Dim maxWeightsIndex As Int32 = values.Count() - 1
            ' total count of required less one (since the index is 0 based)
            Dim requireCount As Int32 = maxIndex - minIndex + 1
            Dim result As Byte() = {}
            ' The range is inclusive. With three values, minIndex 0 and maxIndex 3 take three
            ' bytes and pad one zero, giving length 4.
            If maxIndex <= maxWeightsIndex Then
                ' There's enough values to just take the required values
                result = values.Skip(minIndex).Take(requireCount).ToArray()
            ElseIf minIndex <= maxWeightsIndex Then
                ' There's some values, but not enough to fill the list
                result = values.Skip(minIndex).ToArray()
            End If
            ' If minIndex is past the last value, the result is all zeros of length requireCount.
            ' If maxIndex is below minIndex, it stays empty.
            If result.Count() < requireCount Then
                ' Array is too short, fill it out with 0
                Dim filler As Byte() = Enumerable.Repeat(CByte(0), requireCount - result.Count()).ToArray()
                result = result.Concat(filler).ToArray()
            End If
            Return result
        End Function
    End Class
End Namespace
