' Declares a property's name and type and, for arrays, the item kind and the descriptor of object
' items.
Namespace ObjectDescriptors
    Public Interface IPropertyDescriptor

#Region "Properties"
        ReadOnly Property Name As String
        ReadOnly Property Type As String
        ReadOnly Property ArrayItemType As ArrayItemType
        ReadOnly Property ArrayItemObjectDescriptor As IObjectDescriptor
#End Region

    End Interface
End Namespace
