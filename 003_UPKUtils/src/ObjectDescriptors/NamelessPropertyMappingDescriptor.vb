' Holds, for one package version and platform, a table that maps numeric property codes to
' property names, serialized to XML with YAXLib. IsMatch decides whether the table applies to a
' package, and GetPropertyName and GetPropertyCode then translate in either direction. The three
' factory methods build the built-in tables, each using the same seven names with different hex
' codes. The platform string is turned into a Platforms value on first use and cached.
Imports UPK.Utils.GameProfiles
Imports YAXLib.Attributes

Namespace ObjectDescriptors
  <YAXSerializableType(FieldsToSerialize:=YAXLib.Enums.YAXSerializationFields.AttributedFieldsOnly)>
  <YAXSerializeAs("NamelessPropertyMapping")>
  Public Class NamelessPropertyMappingDescriptor
    Implements INamelessPropertyMappingDescriptor

    <YAXSerializableField(), YAXDontSerializeIfNull(), YAXErrorIfMissed(YAXLib.Enums.YAXExceptionTypes.Ignore)>
    <YAXSerializeAs("packageVersion"), YAXAttributeForClass()>
    Private _packageVersion As String
    <YAXSerializableField(), YAXDontSerializeIfNull(), YAXErrorIfMissed(YAXLib.Enums.YAXExceptionTypes.Ignore)>
    <YAXSerializeAs("platform"), YAXAttributeForClass()>
    Private _platform As String
    <YAXSerializableField(), YAXCollection(YAXLib.Enums.YAXCollectionSerializationTypes.Recursive, EachElementName:="NamelessProperty")>
    <YAXDontSerializeIfNull(), YAXErrorIfMissed(YAXLib.Enums.YAXExceptionTypes.Ignore)>
    <YAXSerializeAs("NamelessProperties")>
    Private _properties As IEnumerable(Of NamelessPropertyDescriptor)
    ''' <summary>
    ''' Has no YAX attribute, so under AttributedFieldsOnly it stays out of the XML. The Platform
    ''' property fills it.
    ''' </summary>
    Private _platformEnum As Platforms?

    Public Shared Function CreateBatmanArkhamCityPC() As NamelessPropertyMappingDescriptor
      Dim lDescr As New NamelessPropertyMappingDescriptor

      lDescr._packageVersion = "805.101"
      ' Stored as the enum member's name so it can be written as an XML attribute.
      lDescr._platform = Platforms.PC.ToString
      Dim lProps As New List(Of NamelessPropertyDescriptor)
      lProps.Add(NamelessPropertyDescriptor.Create("E0", "SizeX"))
      lProps.Add(NamelessPropertyDescriptor.Create("E4", "SizeY"))
      lProps.Add(NamelessPropertyDescriptor.Create("E8", "OriginalSizeX"))
      lProps.Add(NamelessPropertyDescriptor.Create("EC", "OriginalSizeY"))
      lProps.Add(NamelessPropertyDescriptor.Create("104", "TextureFileCacheName"))
      lProps.Add(NamelessPropertyDescriptor.Create("138", "MipTailBaseIdx"))
      lProps.Add(NamelessPropertyDescriptor.Create("140", "FirstResourceMemMip"))
      lDescr._properties = lProps

      Return lDescr

    End Function

    Public Shared Function CreateBatmanArkhamOriginsOnlinePC() As NamelessPropertyMappingDescriptor
      Dim lDescr As New NamelessPropertyMappingDescriptor

      lDescr._packageVersion = "807.104"
      lDescr._platform = Platforms.PC.ToString
      Dim lProps As New List(Of NamelessPropertyDescriptor)
      lProps.Add(NamelessPropertyDescriptor.Create("E4", "SizeX"))
      lProps.Add(NamelessPropertyDescriptor.Create("E8", "SizeY"))
      lProps.Add(NamelessPropertyDescriptor.Create("EC", "OriginalSizeX"))
      lProps.Add(NamelessPropertyDescriptor.Create("F0", "OriginalSizeY"))
      lProps.Add(NamelessPropertyDescriptor.Create("108", "TextureFileCacheName"))
      lProps.Add(NamelessPropertyDescriptor.Create("13C", "MipTailBaseIdx"))
      lProps.Add(NamelessPropertyDescriptor.Create("144", "FirstResourceMemMip"))
      lDescr._properties = lProps

      Return lDescr

    End Function

    Public Shared Function CreateBatmanArkhamKnightPC() As NamelessPropertyMappingDescriptor
      Dim lDescr As New NamelessPropertyMappingDescriptor

      lDescr._packageVersion = "863.32995"
      lDescr._platform = Platforms.PC.ToString
      Dim lProps As New List(Of NamelessPropertyDescriptor)
      lProps.Add(NamelessPropertyDescriptor.Create("144", "SizeX"))
      lProps.Add(NamelessPropertyDescriptor.Create("148", "SizeY"))
      lProps.Add(NamelessPropertyDescriptor.Create("14C", "OriginalSizeX"))
      lProps.Add(NamelessPropertyDescriptor.Create("150", "OriginalSizeY"))
      lProps.Add(NamelessPropertyDescriptor.Create("180", "TextureFileCacheName"))
      lProps.Add(NamelessPropertyDescriptor.Create("1D4", "MipTailBaseIdx"))
      lProps.Add(NamelessPropertyDescriptor.Create("1E0", "FirstResourceMemMip"))
      lDescr._properties = lProps

      Return lDescr

    End Function

    Public Function IsMatch(packageId As PackageProfiles.PackageProfileId) As Boolean Implements INamelessPropertyMappingDescriptor.IsMatch
      ' Both the version text and the platform must match. The text is compared exactly, so a
      ' version written as "0805.101" in the XML would not match 805.101.
      Return $"{packageId.FileVersion}.{packageId.LicenseeVersion}" = _packageVersion AndAlso
        packageId.Platform = Platform
    End Function

    Public Function GetPropertyName(code As UInt16) As String Implements INamelessPropertyMappingDescriptor.GetPropertyName
      ' Descriptors are checked in order, each code parsed through Code, until one equals the
      ' given code. Returns that descriptor's name, or Nothing when the list is absent or nothing
      ' matches.
      Return _properties?.FirstOrDefault(Function(x) x.Code = code)?.Name
    End Function

    Public Function GetPropertyCode(name As String) As UInt16? Implements INamelessPropertyMappingDescriptor.GetPropertyCode
      ' Returns Nothing rather than 0 when no name matches, so callers can tell a missing name
      ' from code 0.
      Return _properties?.FirstOrDefault(Function(x) x.Name = name)?.Code
    End Function

    Private ReadOnly Property Platform As Platforms
      Get
        If (_platformEnum Is Nothing) Then
          ' The string is converted by PlatformFeatures.GetPlatform only once per instance, since
          ' the result is cached.
          _platformEnum = PlatformFeatures.GetPlatform(_platform)
        End If
        Return CType(_platformEnum, Platforms)
      End Get
    End Property
  End Class
End Namespace
