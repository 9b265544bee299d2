' Small replacement for YAXLib, which no registry serves; members = only those the project calls.
Namespace YAXLib.Enums
    Public Enum YAXSerializationFields
        AttributedFieldsOnly
        AllFields
    End Enum
End Namespace
