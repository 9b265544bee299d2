' Small replacement for YAXLib, which no registry serves; members = only those the project calls.
Namespace YAXLib.Attributes
    <System.AttributeUsage(System.AttributeTargets.Field Or System.AttributeTargets.Property)>
    Public Class YAXErrorIfMissedAttribute
        Inherits System.Attribute
        Public ReadOnly Property TreatErrorsAs As YAXLib.Enums.YAXExceptionTypes

        Public Sub New(treatAs As YAXLib.Enums.YAXExceptionTypes)
            TreatErrorsAs = treatAs
        End Sub
    End Class
End Namespace
