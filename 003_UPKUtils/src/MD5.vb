' Computes MD5 digests. GetChecksumBytes hashes the whole array in one TransformFinalBlock call
' and returns the 16-byte hash, or Nothing for Nothing input. GetChecksumHexString formats that
' hash as space-separated uppercase pairs such as "0A FF 3C", or returns "No data" for Nothing
' input.
Imports System.Security.Cryptography

Public Class MD5
    Public Shared Function GetChecksumBytes(data() As Byte) As Byte()
        If data Is Nothing Then Return Nothing
        Dim checksum As Byte() = Nothing
        Using hasher As System.Security.Cryptography.MD5 = System.Security.Cryptography.MD5.Create()
            hasher.TransformFinalBlock(data, 0, data.Length)
            checksum = hasher.Hash
        End Using
        Return checksum
    End Function
    Public Shared Function GetChecksumHexString(data() As Byte) As String
        Dim checksumBytes = GetChecksumBytes(data)
        If checksumBytes Is Nothing OrElse Not checksumBytes.Any() Then
            Return "No data"
        End If
        Return String.Join(" ", checksumBytes.Select(Function(x) String.Format("{0:x2}", x).ToUpper()).ToArray())
    End Function
End Class
