' Small replacement for YAXLib, which no registry serves; members = only those the project calls.
Namespace YAXLib.Attributes
    <System.AttributeUsage(System.AttributeTargets.Class Or System.AttributeTargets.Struct)>
    Public Class YAXSerializableTypeAttribute
        Inherits System.Attribute
        Public Property FieldsToSerialize As YAXLib.Enums.YAXSerializationFields = YAXLib.Enums.YAXSerializationFields.AttributedFieldsOnly
    End Class
End Namespace
