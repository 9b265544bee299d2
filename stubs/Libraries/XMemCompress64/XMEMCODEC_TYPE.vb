' Small replacement for UPK.XMemCompress64 (a wrapper of the native Xbox 360 XMemCompress LZX codec), which no registry serves; members = only those the project calls.
Namespace UPK.XMemCompress64
    Public Enum XMEMCODEC_TYPE
        XMEMCODEC_LZX = 1
    End Enum
End Namespace
