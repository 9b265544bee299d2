' Lists texture filters: default, not supported, warnings and errors.
Namespace TextureCollections
    Public Enum FilterType
        [Default]
        NotSupported
        Warnings
        Errors
    End Enum
End Namespace
