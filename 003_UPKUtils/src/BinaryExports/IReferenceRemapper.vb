' Declares lookups that map a name index and an object reference to remapped integers.
Namespace BinaryExports
    Public Interface IReferenceRemapper

#Region "Methods"
        Function GetRemappedNameIndex(nameIndex As Integer) As Integer
        Function GetRemappedObjectReference(objref As Integer) As Integer
#End Region

    End Interface
End Namespace
