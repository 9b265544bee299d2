' Small replacement for YAXLib, which no registry serves; members = only those the project calls.
Namespace YAXLib.Attributes
    <System.AttributeUsage(System.AttributeTargets.Field Or System.AttributeTargets.Property)>
    Public Class YAXCollectionAttribute
        Inherits System.Attribute
        Public ReadOnly Property SerializationType As YAXLib.Enums.YAXCollectionSerializationTypes
        Public Property EachElementName As String
        Public Property SeparateBy As String = " "
        Public Property IsWhiteSpaceSeparator As Boolean = True

        Public Sub New(serializationType As YAXLib.Enums.YAXCollectionSerializationTypes)
            Me.SerializationType = serializationType
        End Sub
    End Class
End Namespace
