' Declares a lookup of object descriptors by class name.
Namespace ObjectDescriptors
    Public Interface IObjectDescriptors
#Region "Methods"
        Function GetDescriptor(className As String) As IObjectDescriptor
#End Region
    End Interface
End Namespace
