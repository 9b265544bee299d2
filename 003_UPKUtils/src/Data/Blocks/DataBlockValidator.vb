' Checks that a sequence of data blocks covers a gap-free uncompressed range in the order given.
Namespace Data.Blocks
    Public Class DataBlockValidator

        Public Shared Sub ValidateDataBlocks(dataBlocks As IEnumerable(Of IDataBlock))
            Dim prevBlock As IDataBlock = Nothing

            For Each dataBlock In dataBlocks
                ' EndOffset is inclusive: a block ending at 99 must be followed by one starting at
                ' 100; the first block and an empty sequence pass.
                If (Not prevBlock Is Nothing AndAlso prevBlock.UncompressedDataRange.EndOffset + 1 <> dataBlock.UncompressedDataRange.Offset) Then
                    Throw New InvalidOperationException($"Non contiguous datablocks detected:{Environment.NewLine}{prevBlock.ToString()}{Environment.NewLine}{dataBlock.ToString()}")
                End If

                prevBlock = dataBlock
            Next
        End Sub

    End Class
End Namespace
