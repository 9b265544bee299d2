' Small replacement for YAXLib, which no registry serves; members = only those the project calls.
Namespace YAXLib.Enums
    Public Enum YAXCollectionSerializationTypes
        Recursive
        RecursiveWithNoContainingElement
        Serially
    End Enum
End Namespace
