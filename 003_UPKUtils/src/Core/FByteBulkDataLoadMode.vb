' Lists bulk data load modes, with None as -1 and the others starting at 0.
Namespace Core
    Public Enum FByteBulkDataLoadMode
        None = -1
        HeaderOnly = 0
        HeaderWithLocalData = 1
    End Enum
End Namespace
