' Describes one property of an object layout, filled from XML by YAXLib: the name, type and
' item-type fields map to attributes of a "Property" element, and the nested "Object" element maps
' to an object descriptor. Callers read it through IPropertyDescriptor, which has no setters, so
' the values come only from deserialization. Absent attributes or elements are ignored rather than
' raising errors, and they leave their fields Nothing.
Imports System.Xml.Serialization
Imports YAXLib
Imports YAXLib.Attributes
Imports YAXLib.Enums

Namespace ObjectDescriptors
    ''' <summary>
    ''' AllFields makes YAXLib serialize the private fields directly, which is how they get values
    ''' even though the public properties are read-only.
    ''' </summary>
    <YAXSerializableType(FieldsToSerialize:=YAXLib.Enums.YAXSerializationFields.AllFields)>
    <YAXSerializeAs("Property")>
    Public Class PropertyDescriptor
        Implements IPropertyDescriptor
        <YAXSerializableField>
        <YAXAttributeForClass>
        <YAXSerializeAs("name")>
        <YAXDontSerializeIfNull>
        <YAXErrorIfMissed(YAXExceptionTypes.Ignore)>
        Private _name As String

        <YAXSerializableField>
        <YAXAttributeForClass>
        <YAXSerializeAs("type")>
        <YAXDontSerializeIfNull>
        <YAXErrorIfMissed(YAXExceptionTypes.Ignore)>
        Private _type As String

        <YAXSerializableField()>
        <YAXAttributeForClass>
        <YAXSerializeAs("itemType")>
        <YAXDontSerializeIfNull>
        <YAXErrorIfMissed(YAXExceptionTypes.Ignore)>
        Private _itemType As String

        <YAXSerializableField()>
        <YAXSerializeAs("Object")>
        <YAXDontSerializeIfNull>
        <YAXErrorIfMissed(YAXExceptionTypes.Ignore)>
        Private _object As ObjectDescriptor

        Public ReadOnly Property Name As String Implements IPropertyDescriptor.Name
            Get
                Return _name
            End Get
        End Property

        Public ReadOnly Property Type As String Implements IPropertyDescriptor.Type
            Get
                Return _type
            End Get
        End Property

        Public ReadOnly Property ArrayItemType As ArrayItemType Implements IPropertyDescriptor.ArrayItemType
            Get
                ' The attribute text must match exactly; any other text, or Nothing when itemType
                ' was absent, gives Unknown.
                If _itemType = "Object" Then
                    Return ArrayItemType.Object
                ElseIf _itemType = "ObjectReference" Then
                    Return ArrayItemType.ObjectReference
                ElseIf _itemType = "Name" Then
                    Return ArrayItemType.Name
                Else
                    Return ArrayItemType.Unknown
                End If
            End Get
        End Property

        ''' <summary>
        ''' Nothing when the property had no nested Object element.
        ''' </summary>
        Public ReadOnly Property ArrayItemObjectDescriptor As IObjectDescriptor Implements IPropertyDescriptor.ArrayItemObjectDescriptor
            Get
                Return _object
            End Get
        End Property
    End Class

End Namespace
