' Small replacement for YAXLib, which no registry serves; members = only those the project calls.
' A reflection-based XML serializer for the attributes in YAXLib.Attributes:
' - members: with AttributedFieldsOnly the fields and read/write properties marked YAXSerializableField
'   (any visibility, base classes included); with AllFields every field as well; YAXDontSerialize excludes;
' - names: YAXSerializeAs renames a class or member (else the type or member name);
'   YAXAttributeForClass writes a member as an attribute of its parent element;
' - values: strings, numbers, booleans, enums and their Nullable forms are text; other classes are nested elements;
'   arrays and IEnumerable(Of T) are collections (YAXCollection: Recursive = a containing element with one element
'   per item, RecursiveWithNoContainingElement = the item elements directly in the parent, Serially = one text
'   joined by SeparateBy);
' - nulls: YAXDontSerializeIfNull skips a Nothing value, otherwise it is written empty;
' - missing on read: with YAXErrorIfMissed(Ignore) the member keeps its default, otherwise a XmlException is thrown.
Imports YAXLib.Attributes
Imports YAXLib.Enums

Namespace YAXLib
    Public Class YAXSerializer
        Private ReadOnly _type As Type

        Public Sub New(type As Type)
            _type = type
        End Sub

        Public Function Serialize(obj As Object) As String
            Dim type = If(obj Is Nothing, _type, obj.GetType())
            Return ToElement(ClassAlias(type), obj).ToString()
        End Function

        Public Function Deserialize(xml As String) As Object
            Return FromElement(XElement.Parse(xml), _type)
        End Function

        Private Shared Function ToElement(name As String, obj As Object) As XElement
            Dim el As New XElement(name)
            If obj Is Nothing Then Return el
            If IsSimple(obj.GetType()) Then
                el.Value = ToText(obj)
                Return el
            End If
            For Each m In Members(obj.GetType())
                Dim value = GetValue(m, obj)
                If value Is Nothing AndAlso m.IsDefined(GetType(YAXDontSerializeIfNullAttribute)) Then Continue For
                Dim memberAlias = AliasOf(m)
                Dim coll = m.GetCustomAttribute(Of YAXCollectionAttribute)()
                Dim itemType = ItemTypeOf(MemberType(m))
                If itemType IsNot Nothing AndAlso (coll Is Nothing OrElse coll.SerializationType <> YAXCollectionSerializationTypes.Serially) Then
                    Dim itemName = If(coll?.EachElementName, ClassAlias(itemType))
                    Dim items = If(value Is Nothing, {}, DirectCast(value, IEnumerable).Cast(Of Object)()).Select(Function(i) ToElement(itemName, i)).ToList()
                    If coll IsNot Nothing AndAlso coll.SerializationType = YAXCollectionSerializationTypes.RecursiveWithNoContainingElement Then
                        el.Add(items)
                    Else
                        el.Add(New XElement(memberAlias, items))
                    End If
                ElseIf itemType IsNot Nothing OrElse IsSimple(MemberType(m)) Then
                    Dim text As String = ""
                    If value Is Nothing Then
                    ElseIf itemType Is Nothing Then
                        text = ToText(value)
                    Else
                        text = String.Join(coll.SeparateBy, DirectCast(value, IEnumerable).Cast(Of Object)().Select(AddressOf ToText))
                    End If
                    If m.IsDefined(GetType(YAXAttributeForClassAttribute)) Then
                        el.SetAttributeValue(memberAlias, text)
                    Else
                        el.Add(New XElement(memberAlias, text))
                    End If
                Else
                    el.Add(ToElement(memberAlias, value))
                End If
            Next
            Return el
        End Function

        Private Shared Function FromElement(el As XElement, type As Type) As Object
            If IsSimple(type) Then Return FromText(el.Value, type)
            Dim obj = Activator.CreateInstance(type, nonPublic:=True)
            For Each m In Members(type)
                Dim memberAlias = AliasOf(m)
                Dim memberType = YAXSerializer.MemberType(m)
                Dim coll = m.GetCustomAttribute(Of YAXCollectionAttribute)()
                Dim itemType = ItemTypeOf(memberType)
                Dim missedAttribute = m.GetCustomAttribute(Of YAXErrorIfMissedAttribute)()
                Dim ignoreMissing = missedAttribute IsNot Nothing AndAlso missedAttribute.TreatErrorsAs = YAXExceptionTypes.Ignore
                Dim value As Object
                If itemType IsNot Nothing AndAlso (coll Is Nothing OrElse coll.SerializationType <> YAXCollectionSerializationTypes.Serially) Then
                    Dim itemName = If(coll?.EachElementName, ClassAlias(itemType))
                    Dim container = el
                    If coll Is Nothing OrElse coll.SerializationType <> YAXCollectionSerializationTypes.RecursiveWithNoContainingElement Then
                        container = el.Element(memberAlias)
                        If container Is Nothing Then
                            If ignoreMissing Then Continue For
                            Throw Missing(memberAlias, el)
                        End If
                    ElseIf ignoreMissing AndAlso Not el.Elements(itemName).Any() Then
                        Continue For
                    End If
                    value = ToCollection(container.Elements(itemName).Select(Function(i) FromElement(i, itemType)), memberType, itemType)
                ElseIf itemType IsNot Nothing OrElse IsSimple(memberType) Then
                    Dim text As String
                    If m.IsDefined(GetType(YAXAttributeForClassAttribute)) Then
                        text = el.Attribute(memberAlias)?.Value
                    Else
                        text = el.Element(memberAlias)?.Value
                    End If
                    If text Is Nothing Then
                        If ignoreMissing Then Continue For
                        Throw Missing(memberAlias, el)
                    End If
                    If itemType Is Nothing Then
                        value = FromText(text, memberType)
                    Else
                        Dim separators As New List(Of String) From {coll.SeparateBy}
                        If coll.IsWhiteSpaceSeparator Then separators.AddRange({" ", vbTab, vbCr, vbLf})
                        Dim parts = text.Split(separators.Where(Function(s) Not String.IsNullOrEmpty(s)).ToArray(), StringSplitOptions.RemoveEmptyEntries)
                        value = ToCollection(parts.Select(Function(p) FromText(p, itemType)), memberType, itemType)
                    End If
                Else
                    Dim child = el.Element(memberAlias)
                    If child Is Nothing Then
                        If ignoreMissing Then Continue For
                        Throw Missing(memberAlias, el)
                    End If
                    value = FromElement(child, memberType)
                End If
                If TypeOf m Is FieldInfo Then
                    DirectCast(m, FieldInfo).SetValue(obj, value)
                Else
                    DirectCast(m, PropertyInfo).SetValue(obj, value)
                End If
            Next
            Return obj
        End Function

        ''' <summary>The serialized fields and properties of type, base classes first.</summary>
        Private Shared Function Members(type As Type) As List(Of MemberInfo)
            Dim typeAttribute = type.GetCustomAttribute(Of YAXSerializableTypeAttribute)(True)
            Dim allFields = typeAttribute IsNot Nothing AndAlso typeAttribute.FieldsToSerialize = YAXSerializationFields.AllFields
            Dim chain As New List(Of Type)
            Dim t = type
            While t IsNot Nothing AndAlso t IsNot GetType(Object)
                chain.Insert(0, t)
                t = t.BaseType
            End While
            Dim result As New List(Of MemberInfo)
            For Each t In chain
                For Each m In t.GetMembers(BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.DeclaredOnly)
                    If m.IsDefined(GetType(YAXDontSerializeAttribute)) Then Continue For
                    Dim marked = m.IsDefined(GetType(YAXSerializableFieldAttribute))
                    If TypeOf m Is FieldInfo Then
                        If marked OrElse (allFields AndAlso Not m.IsDefined(GetType(Runtime.CompilerServices.CompilerGeneratedAttribute))) Then result.Add(m)
                    ElseIf TypeOf m Is PropertyInfo Then
                        Dim p = DirectCast(m, PropertyInfo)
                        If marked AndAlso p.CanRead AndAlso p.CanWrite AndAlso p.GetIndexParameters().Length = 0 Then result.Add(m)
                    End If
                Next
            Next
            Return result
        End Function

        Private Shared Function MemberType(m As MemberInfo) As Type
            Return If(TypeOf m Is FieldInfo, DirectCast(m, FieldInfo).FieldType, DirectCast(m, PropertyInfo).PropertyType)
        End Function

        Private Shared Function GetValue(m As MemberInfo, obj As Object) As Object
            Return If(TypeOf m Is FieldInfo, DirectCast(m, FieldInfo).GetValue(obj), DirectCast(m, PropertyInfo).GetValue(obj))
        End Function

        Private Shared Function AliasOf(m As MemberInfo) As String
            Return If(m.GetCustomAttribute(Of YAXSerializeAsAttribute)()?.SerializeAs, m.Name)
        End Function

        Private Shared Function ClassAlias(type As Type) As String
            Return If(type.GetCustomAttribute(Of YAXSerializeAsAttribute)(False)?.SerializeAs, type.Name)
        End Function

        ''' <summary>
        ''' Only primitives, enums and String count as text here, so members of type Decimal,
        ''' DateTime, Guid or TimeSpan become nested elements holding their YAXSerializableField
        ''' members, of which they have none, and so come back as default values on read. YAXLib
        ''' writes and reads these types as text values.
        ''' </summary>
        Private Shared Function IsSimple(type As Type) As Boolean
            Dim t = If(Nullable.GetUnderlyingType(type), type)
            Return t.IsPrimitive OrElse t.IsEnum OrElse t Is GetType(String)
        End Function

        ''' <summary>The item type of an array or IEnumerable(Of T), else Nothing (strings are not collections).</summary>
        Private Shared Function ItemTypeOf(type As Type) As Type
            ' A dictionary type is taken as a collection of KeyValuePair items. Their read-only
            ' Key and Value are never listed by Members, so each item is written as an empty
            ' element, and on read the List built by ToCollection cannot be assigned to a
            ' dictionary member. YAXLib writes each key and value.
            If type Is GetType(String) Then Return Nothing
            If type.IsArray Then Return type.GetElementType()
            Dim enumerable = If(type.IsInterface AndAlso type.IsGenericType AndAlso type.GetGenericTypeDefinition() Is GetType(IEnumerable(Of)), type,
                                type.GetInterfaces().FirstOrDefault(Function(i) i.IsGenericType AndAlso i.GetGenericTypeDefinition() Is GetType(IEnumerable(Of))))
            Return enumerable?.GetGenericArguments()(0)
        End Function

        Private Shared Function ToCollection(items As IEnumerable(Of Object), memberType As Type, itemType As Type) As Object
            Dim list = DirectCast(Activator.CreateInstance(GetType(List(Of)).MakeGenericType(itemType)), IList)
            For Each item In items
                list.Add(item)
            Next
            If Not memberType.IsArray Then Return list
            Dim array = System.Array.CreateInstance(itemType, list.Count)
            list.CopyTo(array, 0)
            Return array
        End Function

        Private Shared Function ToText(value As Object) As String
            Return Convert.ToString(value, CultureInfo.InvariantCulture)
        End Function

        Private Shared Function FromText(text As String, type As Type) As Object
            Dim t = Nullable.GetUnderlyingType(type)
            If t IsNot Nothing AndAlso text = "" Then Return Nothing
            t = If(t, type)
            If t.IsEnum Then Return [Enum].Parse(t, text, True)
            Return Convert.ChangeType(text, t, CultureInfo.InvariantCulture)
        End Function

        Private Shared Function Missing(name As String, parent As XElement) As Exception
            Return New System.Xml.XmlException($"YAXSerializer: '{name}' is missing in element '{parent.Name}'.")
        End Function
    End Class
End Namespace
