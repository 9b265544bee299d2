' Lists parsing outcomes: OK, ignored, not supported, or an error kind for the application, the
' header, objects, or a specific asset type.
Namespace Reports
    Public Enum ParsingStatus
        OK
        Ignored
        NotSupported
        ApplicationError
        PackageHeaderParsingError
        ObjectParsingError
        TextureParsingError
        MaterialParsingError
        MaterialInstanceConstantParsingError
        StaticMeshParsingError
        SkeletalMeshParsingError
    End Enum
End Namespace
