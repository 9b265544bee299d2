Namespace BinaryExports
    ''' <summary>
    ''' Translates name indexes and object reference indexes through two lists of source-to-target
    ''' pairs. When no pair matches, the input index is returned unchanged. Both lists are held
    ''' exactly as passed in and scanned linearly on every call, so a lazily evaluated sequence is
    ''' enumerated again on each lookup. TargetObjectName is only stored and returned.
    ''' </summary>
    Public Class ReferenceRemapper
        Implements IReferenceRemapper

        Private ReadOnly _nameRemappings As IEnumerable(Of NameEntryRemapping)
        Private ReadOnly _objectRefRemappings As IEnumerable(Of ObjectReferenceEntryRemapping)
        Private ReadOnly _targetObjectName As String

        Public Sub New(nameRemappings As IEnumerable(Of NameEntryRemapping),
                       objectRefRemappings As IEnumerable(Of ObjectReferenceEntryRemapping),
                       targetObjectName As String)

            _nameRemappings = nameRemappings
            _objectRefRemappings = objectRefRemappings
            _targetObjectName = targetObjectName

        End Sub

        Public ReadOnly Property TargetObjectName As String

            Get

                Return _targetObjectName

            End Get

        End Property

        Public Function GetRemappedNameIndex(nameIndex As Integer) As Integer _
                                            Implements IReferenceRemapper.GetRemappedNameIndex

            ' With duplicate SourceIndex entries the first one wins; e.g. pairs 5→12 and 5→20 map
            ' 5 to 12, while 7 with no pair stays 7.
            Dim remapping = _nameRemappings.FirstOrDefault(Function(x) x.SourceIndex = nameIndex)

            If remapping Is Nothing Then

                Return nameIndex

            End If

            Return remapping.TargetIndex

        End Function

        Public Function GetRemappedObjectReference(objref As Integer) As Integer _
                                            Implements IReferenceRemapper.GetRemappedObjectReference

            ' Uses the same first-match-or-unchanged rule as names, but searches only the object
            ' reference pairs.
            Dim remapping = _objectRefRemappings.FirstOrDefault(Function(x) x.SourceIndex = objref)

            If remapping Is Nothing Then

                Return objref

            End If

            Return remapping.TargetIndex

        End Function
    End Class
End Namespace
