Namespace BinaryExports
    Public Class ObjectReferenceEntryRemapping

        Private _SourceIndex As Integer
        Private _TargetIndex As Integer

        Private Sub New(sourceIndex As Integer, targetIndex As Integer)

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

        Public Shared Function FromObjectReference(sourceIndex As Integer, targetIndex As Integer) _
                As ObjectReferenceEntryRemapping

            Return New ObjectReferenceEntryRemapping(sourceIndex, targetIndex)

        End Function

        ''' <summary>
        ''' Converts an index from the export table into an index that can be used to read itself or a linked import index.
        ''' </summary>
        ''' <param name="sourceIndex">The index of the object export as found in the export table</param>
        ''' <param name="targetIndex">The index of the new import or export.</param>
        Public Shared Function FromObjectExportTableIndex(sourceIndex As Integer, targetIndex As Integer) _
                As ObjectReferenceEntryRemapping

            ' Object references for exports are stored as 1-based index
            Return New ObjectReferenceEntryRemapping(sourceIndex + 1, targetIndex + 1)

        End Function

        ''' <summary>
        ''' Converts an index from the import table into an index that can be used to read the linked export index.
        ''' </summary>
        ''' <param name="sourceIndex">The index of the object import as found in the import table</param>
        ''' <param name="targetIndex">The index of the new import or export.</param>
        Public Shared Function FromObjectImportTableIndex(sourceIndex As Integer, targetIndex As Integer) _
                As ObjectReferenceEntryRemapping

            ' Object references are stored as negative value, to differentiate imports from exports.
            ' In addition to that, references are 1-based index.
            Return New ObjectReferenceEntryRemapping((sourceIndex + 1) * -1, (targetIndex + 1) * -1)

        End Function

    End Class
End Namespace
