' Small replacement for YAXLib, which no registry serves; members = only those the project calls.
Namespace YAXLib.Attributes
    <System.AttributeUsage(System.AttributeTargets.Class Or System.AttributeTargets.Struct Or System.AttributeTargets.Field Or System.AttributeTargets.Property)>
    Public Class YAXSerializeAsAttribute
        Inherits System.Attribute
        Public ReadOnly Property SerializeAs As String

        Public Sub New(serializeAs As String)
            Me.SerializeAs = serializeAs
        End Sub
    End Class
End Namespace
