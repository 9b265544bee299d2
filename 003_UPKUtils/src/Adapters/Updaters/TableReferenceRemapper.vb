' Translates name and object references written against a package's original tables so they match
' the tables as they are now, on the rule that entries beyond the original counts moved by however
' many entries the table gained. Each table keeps its original count and a shift (current minus
' original). Indices below the original count stay as they are, and those at or above it move by
' the shift.
Imports UPK.Utils.BinaryExports

Namespace Adapters.Updaters

    Public Class TableReferenceRemapper
        Implements IReferenceRemapper

        Private ReadOnly _originalNameCount As Integer
        Private ReadOnly _nameShift As Integer
        Private ReadOnly _originalImportCount As Integer
        Private ReadOnly _importShift As Integer
        Private ReadOnly _originalExportCount As Integer
        Private ReadOnly _exportShift As Integer

        Public Sub New(originalNameCount As Integer, currentNameCount As Integer, originalImportCount As Integer, currentImportCount As Integer, originalExportCount As Integer, currentExportCount As Integer)
            _originalNameCount = originalNameCount
            ' Example: 100 original names and 103 current gives a shift of 3. Index 100 becomes
            ' 103, while index 99 stays 99.
            _nameShift = currentNameCount - originalNameCount
            _originalImportCount = originalImportCount
            _importShift = currentImportCount - originalImportCount
            _originalExportCount = originalExportCount
            _exportShift = currentExportCount - originalExportCount
        End Sub

        Public Function GetRemappedNameIndex(nameIndex As Integer) As Integer Implements IReferenceRemapper.GetRemappedNameIndex
            If nameIndex >= _originalNameCount Then
                Return nameIndex + _nameShift
            Else
                Return nameIndex
            End If
        End Function

        ''' <summary>
        ''' Object references are 1-based. Positive values point into exports, negative values into
        ''' imports, and zero is returned unchanged.
        ''' </summary>
        Public Function GetRemappedObjectReference(objref As Integer) As Integer Implements IReferenceRemapper.GetRemappedObjectReference
            If objref > 0 Then
                Dim exportIndex = objref - 1
                If exportIndex >= _originalExportCount Then
                    exportIndex += _exportShift
                    Return exportIndex + 1
                End If
            ElseIf objref < 0 Then
                ' Example: with 10 original imports and a shift of 2, reference -11 is import
                ' index 10. That becomes 12 and is returned as -13.
                Dim importIndex As Integer = System.Math.Abs(objref) - 1
                If importIndex >= _originalImportCount Then
                    importIndex += _importShift
                    Return -1 * (importIndex + 1)
                End If
            End If

            Return objref
        End Function
    End Class

End Namespace
