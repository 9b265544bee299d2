Imports UPK.Utils.BinaryExports

Namespace GamePatches
''' <summary>
''' Null reference remapper.
''' Does not remap name/object index values.
''' </summary>
Public Class NullReferenceRemapper
    Implements IReferenceRemapper

    ''' <summary>
    ''' Return the same name index.
    ''' </summary>
    ''' <param name="nameIndex">The name index.</param>
    Public Function GetRemappedNameIndex(nameIndex As Integer) As Integer Implements IReferenceRemapper.GetRemappedNameIndex
        ' Identity mapping: a name index of 5 stays 5.
        Return nameIndex
    End Function

    ''' <summary>
    ''' Return the same object reference value.
    ''' </summary>
    ''' <param name="objref">The object reference value.</param>
    Public Function GetRemappedObjectReference(objref As Integer) As Integer Implements IReferenceRemapper.GetRemappedObjectReference
        ' Identity mapping: object references pass through unchanged, with no change of sign or
        ' offset.
        Return objref
    End Function

End Class
End Namespace
