' Small replacement for YAXLib, which no registry serves; members = only those the project calls.
Namespace YAXLib.Attributes
    <System.AttributeUsage(System.AttributeTargets.Field Or System.AttributeTargets.Property)>
    Public Class YAXDontSerializeIfNullAttribute
        Inherits System.Attribute
    End Class
End Namespace
