' Lists compression methods, with ZLIB, LZO and LZX as powers of two and Unknown as -1.
Namespace Compressions
    Public Enum CompressionFlag
        None = 0
        ZLIB = 1
        LZO = 2
        LZX = 4
        ManagedLZO = 997
        LZ4 = 998
        Oodle = 999
        Unknown = -1
    End Enum
End Namespace
