' Declares a class description that returns property descriptors by name, and the nameless
' property mapping that fits a package profile id.
Imports UPK.Utils.PackageProfiles

Namespace ObjectDescriptors
    Public Interface IObjectDescriptor

#Region "Properties"
        ReadOnly Property ClassName As String

#End Region

#Region "Methods"
        Function GetProperty(propertyName As String) As IPropertyDescriptor
        Function GetNamelessPropertyMapping(packageId As PackageProfileId) As INamelessPropertyMappingDescriptor
#End Region

    End Interface
End Namespace
