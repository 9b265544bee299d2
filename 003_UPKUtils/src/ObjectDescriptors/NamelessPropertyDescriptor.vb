' Describes one nameless property as a hexadecimal code string paired with a name, both read from
' and written to XML as attributes. The numeric code is parsed from the string on first use and
' cached.
Imports YAXLib.Attributes

Namespace ObjectDescriptors
  <YAXSerializableType(FieldsToSerialize:=YAXLib.Enums.YAXSerializationFields.AttributedFieldsOnly)>
  <YAXSerializeAs("NamelessProperty")>
  Public Class NamelessPropertyDescriptor
    Implements INamelessPropertyDescriptor

    <YAXSerializableField(), YAXDontSerializeIfNull(), YAXErrorIfMissed(YAXLib.Enums.YAXExceptionTypes.Ignore)>
    <YAXSerializeAs("code"), YAXAttributeForClass()>
    Private _code As String
    <YAXSerializableField(), YAXDontSerializeIfNull(), YAXErrorIfMissed(YAXLib.Enums.YAXExceptionTypes.Ignore)>
    <YAXSerializeAs("name"), YAXAttributeForClass()>
    Private _name As String
    ''' <summary>
    ''' Kept out of the XML and filled by the Code getter.
    ''' </summary>
    <YAXDontSerialize()>
    Private _uInt16Code As UInt16?

    Public ReadOnly Property Code As UInt16 Implements INamelessPropertyDescriptor.Code
      Get
        If (_uInt16Code Is Nothing) Then
          ' Parsed as hex, so "13C" gives 316. UInt16.Parse throws on a missing, non-hex or
          ' out-of-range string.
          _uInt16Code = UInt16.Parse(_code, Globalization.NumberStyles.HexNumber)
        End If
        Return CType(_uInt16Code, UInt16)
      End Get
    End Property

    Public ReadOnly Property Name As String Implements INamelessPropertyDescriptor.Name
      Get
        Return _name
      End Get
    End Property

    Public Shared Function Create(code As String, name As String) As NamelessPropertyDescriptor

      Return New NamelessPropertyDescriptor With {
        ._code = code,
        ._name = name
      }

    End Function
  End Class
End Namespace
