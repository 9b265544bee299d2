' Compares an actual stream position or byte count with the expected one and throws
' InvalidOperationException when they differ. The four public wrappers differ only in the labels
' they pass to the shared private check. Only the reader-position wrapper lets callers pass their
' own throw flag.
Namespace IO
Public Class Validation
    Public Shared Sub ValidateWriteSize(dataType As Type, actualSize As Long, expectedSize As Long)
        ValidateIOPos("write", "size", dataType, actualSize, expectedSize, True)
    End Sub
    Public Shared Sub ValidateWriterPos(dataType As Type, actualPos As Long, expectedPos As Long)
        ValidateIOPos("writer", "position", dataType, actualPos, expectedPos, True)
    End Sub
    Public Shared Sub ValidateReadSize(dataType As Type, actualSize As Long, expectedSize As Long)
        ValidateIOPos("read", "size", dataType, actualSize, expectedSize, True)
    End Sub
    Public Shared Sub ValidateReaderPos(dataType As Type, actualPos As Long, expectedPos As Long, Optional throwError As Boolean = True)
        ValidateIOPos("reader", "position", dataType, actualPos, expectedPos, throwError)
    End Sub
    Private Shared Sub ValidateIOPos(IOName As String, validationName As String, dataType As Type, actual As Long, expected As Long, Optional throwError As Boolean = True)
        If actual = expected Then Return

        ' Diff is actual minus expected, so reading 10 bytes where 8 were expected reports Diff =
        ' 2, and a shortfall gives a negative value.
        Dim message = $"{dataType.Name}: Invalid {IOName} {validationName} {actual}, expected {expected}. Diff = {actual - expected}"
        If throwError Then
            Throw New InvalidOperationException(message)
        End If
    End Sub
End Class
End Namespace
