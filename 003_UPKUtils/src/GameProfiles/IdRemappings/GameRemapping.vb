' Maps game packages to lists of object ids, each with an integer suffix, and stores the whole
' mapping as XML through YAXLib. A GameRemapping holds PackageRemapping entries, and each of those
' holds ObjectRemapping entries. Only fields marked YAXSerializableField are written; read-only
' properties expose them through the interfaces. FromXmlFile parses the file with XmlDocument and
' hands its markup to YAXSerializer, and ToXmlFile runs the same path in reverse, so both rely on
' the element names set by the attributes.
Imports System.IO
Imports System.Xml
Imports YAXLib
Imports YAXLib.Attributes
Imports YAXLib.Enums

Namespace GameProfiles.IdRemappings
<YAXSerializableType(FieldsToSerialize:=YAXSerializationFields.AttributedFieldsOnly)>
<YAXSerializeAs("IdRemapping")>
Public Class GameRemapping
    Implements IGameRemapping

    ''' <summary>
    ''' Written as a Packages element with one Package child per entry. Stays Nothing until Create
    ''' or deserialization sets it.
    ''' </summary>
    <YAXSerializableField()>
    <YAXCollection(YAXCollectionSerializationTypes.Recursive, EachElementName:="Package")>
    <YAXSerializeAs("Packages")>
    Protected _packages As IEnumerable(Of PackageRemapping)

    Public ReadOnly Property Packages As IEnumerable(Of IPackageRemapping) Implements IGameRemapping.Packages
        Get
            ' Falls back to an empty array when the field is Nothing, so callers can enumerate
            ' without a null check.
            Return If(_packages Is Nothing, {}, _packages)
        End Get
    End Property

    Public Shared Function Create(packages As IEnumerable(Of PackageRemapping)) As GameRemapping
        Return New GameRemapping() With {._packages = packages}
    End Function
    Public Shared Function FromXmlFile(fileName As String) As GameRemapping
        Dim xmlDoc As New XmlDocument()
        ' Load parses the whole file first, so malformed XML throws here before YAXLib sees it.
        xmlDoc.Load(fileName)
        Dim xmlString As String = xmlDoc.InnerXml
        Dim serializer As New YAXSerializer(GetType(GameRemapping))
        ' Deserialize returns Object; the result is converted implicitly to GameRemapping on
        ' return.
        Return serializer.Deserialize(xmlString)
    End Function

    Public Sub ToXmlFile(fileName As String) Implements IGameRemapping.ToXmlFile
        Dim serializer As New YAXSerializer(GetType(GameRemapping))
        Dim xmlString As String = serializer.Serialize(Me)
        Dim xmlDoc As New XmlDocument()
        ' The serialized string is parsed back into an XmlDocument so that Save can write it to
        ' the file.
        xmlDoc.LoadXml(xmlString)
        xmlDoc.Save(fileName)
    End Sub
End Class

<YAXSerializableType(FieldsToSerialize:=YAXSerializationFields.AttributedFieldsOnly)>
Public Class ObjectRemapping
    Implements IObjectRemapping

    <YAXSerializableField()>
    <YAXSerializeAs("id")>
    <YAXAttributeForClass()>
    Private _id As String
    ''' <summary>
    ''' Both fields become attributes of each Object element rather than child elements.
    ''' </summary>
    <YAXSerializableField()>
    <YAXSerializeAs("suffix")>
    <YAXAttributeForClass()>
    Private _suffix As Integer

    Public ReadOnly Property Id As String Implements IObjectRemapping.Id
        Get
            Return _id
        End Get
    End Property
    Public ReadOnly Property Suffix As Integer Implements IObjectRemapping.Suffix
        Get
            Return _suffix
        End Get
    End Property

    Public Shared Function Create(id As String, suffix As Integer) As ObjectRemapping
        Return New ObjectRemapping() With {
        ._id = id,
        ._suffix = suffix
        }
    End Function

End Class
<YAXSerializableType(FieldsToSerialize:=YAXSerializationFields.AttributedFieldsOnly)>
Public Class PackageRemapping
    Implements IPackageRemapping

    <YAXSerializableField()>
    <YAXSerializeAs("path")>
    <YAXAttributeForClass>
    Private _path As String
    ''' <summary>
    ''' YAXDontSerializeIfNull writes a package with no objects without an Objects element.
    ''' YAXErrorIfMissed Ignore lets such an element be read back with this field left Nothing,
    ''' which the Objects property turns into an empty sequence.
    ''' </summary>
    <YAXSerializableField()>
    <YAXSerializeAs("Objects")>
    <YAXCollection(YAXCollectionSerializationTypes.Recursive, EachElementName:="Object")>
    <YAXDontSerializeIfNull()>
    <YAXErrorIfMissed(YAXExceptionTypes.Ignore)>
    Protected _objects As IEnumerable(Of ObjectRemapping)

    Public ReadOnly Property Path As String Implements IPackageRemapping.Path
        Get
            Return _path
        End Get
    End Property
    Public ReadOnly Property Objects As IEnumerable(Of IObjectRemapping) Implements IPackageRemapping.Objects
        Get
            Return If(_objects Is Nothing, {}, _objects)
        End Get
    End Property
    Public Shared Function Create(path As String,
                                  objects As IEnumerable(Of ObjectRemapping)) As PackageRemapping
        Return New PackageRemapping() With {
        ._path = path,
        ._objects = objects
        }
    End Function


End Class
End Namespace
