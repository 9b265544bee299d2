Namespace Core
    ''' <summary>
    ''' Local is 0, the value of a field that was never set.
    ''' </summary>
    Public Enum BulkDataStorageType
        Local = 0
        LocalSeparateData = 1
        ExternalFile = 2
    End Enum
End Namespace
