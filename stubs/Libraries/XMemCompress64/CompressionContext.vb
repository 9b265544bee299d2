' Small replacement for UPK.XMemCompress64 (a wrapper of the native Xbox 360 XMemCompress LZX codec), which no registry serves; members = only those the project calls.
' The native codec is not available here, so Compress throws NotSupportedException.
Namespace UPK.XMemCompress64
    Public Class CompressionContext
        Private ReadOnly _codecType As XMEMCODEC_TYPE

        Public Sub New(codecType As XMEMCODEC_TYPE)
            _codecType = codecType
        End Sub

        Public Function Compress(data As Byte()) As Byte()
            Throw New System.NotSupportedException($"XMemCompress {_codecType} (Xbox 360 LZX) compression is not available: it needs the native XMemCompress codec.")
        End Function

        Public Sub Reset()
        End Sub
    End Class
End Namespace
