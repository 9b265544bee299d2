' Lists the two string encodings, with ASCII as 0 and Unicode as 1.
Namespace Core
    Public Enum FStringFormat
        ASCII = 0
        Unicode = 1
    End Enum
End Namespace
