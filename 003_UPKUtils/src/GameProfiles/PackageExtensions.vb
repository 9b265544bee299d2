' Holds a list of file-extension strings, defaulting to a single .upk entry, and saves or loads it
' as XML through YAXLib using an XmlDocument round trip.
Imports YAXLib
Imports YAXLib.Attributes
Imports YAXLib.Enums
Imports System.Xml
Namespace GameProfiles
<YAXSerializableType(FieldsToSerialize:=YAXSerializationFields.AttributedFieldsOnly)>
<YAXSerializeAs("PackageExtensions")>
Public Class PackageExtensions
    Implements IPackageExtensions

    <YAXSerializableField()>
    <YAXSerializeAs("values")>
    <YAXCollection(YAXCollectionSerializationTypes.Serially, SeparateBy:=";", IsWhiteSpaceSeparator:=False)>
    Private _values As New List(Of String)

    Public ReadOnly Property Values As IEnumerable(Of String) Implements IPackageExtensions.Values
        Get
            Return _values
        End Get
    End Property

    Public Shared Function CreateDefault() As PackageExtensions
        Return New PackageExtensions() With {
        ._values = {".upk"}.ToList
        }
    End Function

    Public Shared ReadOnly Property ExportFileName As String
        Get
            Return "PackageExtensions.xml"
        End Get
    End Property

    Public Shared Function FromXmlFile(fileName As String) As PackageExtensions
        Dim xmlDoc As New XmlDocument()
        xmlDoc.Load(fileName)
        Dim xmlString As String = xmlDoc.InnerXml
        Dim serializer As New YAXSerializer(GetType(PackageExtensions))
        Return serializer.Deserialize(xmlString)
    End Function

    Public Sub ToXmlFile(fileName As String)
        Dim serializer As New YAXSerializer(GetType(PackageExtensions))
        Dim xmlString As String = serializer.Serialize(Me)
        Dim xmlDoc As New XmlDocument()
        xmlDoc.LoadXml(xmlString)
        xmlDoc.Save(fileName)
    End Sub

End Class
End Namespace
