' Builds spaced, two-digit uppercase hexadecimal text for each byte, restarting the text after
' every 16 bytes.
Namespace Debug


    Public Class HexPrint

        Public Shared Sub Print(ByVal bytes() As Byte)
            Dim Content As String = ""
            Dim HexAlign As Integer = 0

            For Each tByte As Byte In bytes
                Dim tHex As String = Hex(tByte)
                ' Hex gives no leading zero, so 10 becomes "A" and is padded to "0A".
                If tHex.Length = 1 Then tHex = "0" & tHex
                Content &= tHex & " "
                HexAlign += 1
                If HexAlign = 16 Then
                    Content = ""
                    HexAlign = 0
                End If
            Next
        End Sub

    End Class

End Namespace
