''' <summary>
''' Allocates a zeroed byte array of count bytes; a count of 0 yields an empty array.
''' </summary>
Public Class ByteArrays

    Public Shared Function Create(count As Long) As Byte()

        Return New Byte(count - 1) {}

    End Function


End Class
