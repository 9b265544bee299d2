' Lists the value tags passed to the reader's read calls, with Any as the default.
Namespace IO
    Public Enum IODataType
        Any
        FStringLenght
        PackageSignature
        MaxBlockSize
        DiskSize
        UncompressedSize
    End Enum
End Namespace
