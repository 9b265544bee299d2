Namespace Core
    ''' <summary>
    ''' Local is 0, the value of a field that was never set.
    ''' </summary>
    Public Enum BulkDataStorageType
        Local = 0
        LocalSeparateData = 1
        ExternalFile = 2
        ''' <summary>
        ''' The payload sits in the package right after its header and is read with it. It is
        ''' Local under the name that the mip adapter uses.
        ''' </summary>
        AlwaysLoad = Local
    End Enum
End Namespace
