' Measures how far a reader has moved: the constructor stores its position, and GetByteSize
' returns the current position minus that start, which is negative if the reader moved back.
Imports UPK.Utils.IO.Readers

Namespace Debug

    Public Class ByteSizeRecorder

        Private _offset As Long

        Public Sub New(ByVal reader As IUBinaryReader)
            _offset = reader.Position
        End Sub

        Public Function GetByteSize(ByVal reader As IUBinaryReader) As Long
            Return reader.Position - _offset
        End Function

    End Class

End Namespace
