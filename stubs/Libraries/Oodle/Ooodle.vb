' Small replacement for UPK.Oodle (a wrapper of the proprietary native Oodle codec, oo2core), which no registry serves; members = only those the project calls.
' The native codec is not available here, so both calls throw NotSupportedException.
' version is the profile's Oodle version number (or the caller's OodleVersion enum value, which converts to it).
Namespace UPK.Oodle
    Public Class Ooodle
        Public Shared Function Compress(data As Byte(), version As Integer) As Byte()
            Throw New System.NotSupportedException($"Oodle compression (version {version}) is not available: it needs the proprietary native Oodle codec.")
        End Function

        Public Shared Function Decompress(data As Byte(), uncompressedSize As Long, version As Integer) As Byte()
            Throw New System.NotSupportedException($"Oodle decompression (version {version}) is not available: it needs the proprietary native Oodle codec.")
        End Function
    End Class
End Namespace
