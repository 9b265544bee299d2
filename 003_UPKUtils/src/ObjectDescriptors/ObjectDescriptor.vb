' Describes one object class for the XML descriptor file: its class name, its named property
' descriptors and the nameless-property mappings that apply per package. Lookups return the first
' match or Nothing. They still work when a list is absent from the XML, because missing fields are
' ignored on load and the lookups use null-conditional access.
Imports YAXLib.Attributes

Namespace ObjectDescriptors
  <YAXSerializableType(FieldsToSerialize:=YAXLib.Enums.YAXSerializationFields.AttributedFieldsOnly)>
  <YAXSerializeAs("Object")>
  Public Class ObjectDescriptor
    Implements IObjectDescriptor

    <YAXSerializableField(), YAXDontSerializeIfNull(), YAXErrorIfMissed(YAXLib.Enums.YAXExceptionTypes.Ignore)>
    <YAXSerializeAs("className"), YAXAttributeForClass()>
    Private _className As String
    <YAXSerializableField(), YAXCollection(YAXLib.Enums.YAXCollectionSerializationTypes.Recursive, EachElementName:="Property")>
    <YAXDontSerializeIfNull(), YAXErrorIfMissed(YAXLib.Enums.YAXExceptionTypes.Ignore)>
    <YAXSerializeAs("Properties")>
    Private _properties As IEnumerable(Of PropertyDescriptor)
    <YAXSerializableField(), YAXCollection(YAXLib.Enums.YAXCollectionSerializationTypes.Recursive, EachElementName:="NamelessPropertyMapping")>
    <YAXDontSerializeIfNull(), YAXErrorIfMissed(YAXLib.Enums.YAXExceptionTypes.Ignore)>
    <YAXSerializeAs("NamelessPropertiesMappings")>
    Private _namelessPropertiesMapping As IEnumerable(Of NamelessPropertyMappingDescriptor)

    Public ReadOnly Property ClassName As String Implements IObjectDescriptor.ClassName
      Get
        Return _className
      End Get
    End Property

    Public Shared Function CreateDefaultTexture2D() As ObjectDescriptor
      Dim lTexDescriptor As New ObjectDescriptor With {
        ._className = UConstants.Texture2D,
        ._properties = New PropertyDescriptor() {}
      }
      Dim lTextureNamelessMapping As New List(Of NamelessPropertyMappingDescriptor)
      ' List order matters, because GetNamelessPropertyMapping returns the first mapping whose
      ' IsMatch succeeds.
      lTextureNamelessMapping.Add(NamelessPropertyMappingDescriptor.CreateBatmanArkhamCityPC)
      lTextureNamelessMapping.Add(NamelessPropertyMappingDescriptor.CreateBatmanArkhamOriginsOnlinePC)
      lTextureNamelessMapping.Add(NamelessPropertyMappingDescriptor.CreateBatmanArkhamKnightPC)
      lTexDescriptor._namelessPropertiesMapping = lTextureNamelessMapping
      Return lTexDescriptor
    End Function

    Public Function GetProperty(propertyName As String) As IPropertyDescriptor Implements IObjectDescriptor.GetProperty
      Return _properties?.FirstOrDefault(Function(x) x.Name = propertyName)
    End Function

    Public Function GetNamelessPropertyMapping(packageId As PackageProfiles.PackageProfileId) As INamelessPropertyMappingDescriptor Implements IObjectDescriptor.GetNamelessPropertyMapping
      ' Returns Nothing when no mapping matches both the package's version and its platform.
      Return _namelessPropertiesMapping?.FirstOrDefault(Function(x) x.IsMatch(packageId))
    End Function

  End Class
End Namespace
