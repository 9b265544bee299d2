' Declares a property known by a 16-bit code together with its name.
Namespace ObjectDescriptors
    Public Interface INamelessPropertyDescriptor

#Region "Properties"
        ReadOnly Property Code As UInt16
        ReadOnly Property Name As String
#End Region

    End Interface
End Namespace
