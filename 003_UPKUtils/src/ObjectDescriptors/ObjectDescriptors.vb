' Root of the object descriptor XML file, holding a list of ObjectDescriptor entries that are
' looked up by class name. CreateDefault builds the built-in set, ToXmlFile writes an instance
' with YAXLib, and FromXmlFile reads such a file back into an instance.
Imports YAXLib.Attributes
Imports System.Xml

Namespace ObjectDescriptors
  <YAXSerializableType(FieldsToSerialize:=YAXLib.Enums.YAXSerializationFields.AttributedFieldsOnly)>
  <YAXSerializeAs("ObjectDescriptors")>
  Public Class ObjectDescriptors
    Implements IObjectDescriptors

    <YAXSerializableField(), YAXCollection(YAXLib.Enums.YAXCollectionSerializationTypes.Recursive, EachElementName:="Object")>
    <YAXSerializeAs("Objects")>
    Private _objects As IEnumerable(Of ObjectDescriptor)

    Public Shared ReadOnly Property ExportFileName As String
      Get
        Return "ObjectDescriptors.xml"
      End Get
    End Property

    Public Shared Function CreateDefault() As ObjectDescriptors
      Dim lDescriptors As New ObjectDescriptors()
      lDescriptors._objects = {
        ObjectDescriptor.CreateDefaultTexture2D
      }
      Return lDescriptors
    End Function

    Public Shared Function FromXmlFile(fileName As String) As ObjectDescriptors
      Dim lDoc As New XmlDocument()
      lDoc.Load(fileName)
      Dim lParser As New YAXLib.YAXSerializer(GetType(ObjectDescriptors))
      ' The file is first loaded into an XmlDocument, and its InnerXml text is what YAXLib
      ' deserializes. The result is then converted to ObjectDescriptors.
      Return lParser.Deserialize(lDoc.InnerXml)
    End Function

    Public Sub ToXmlFile(fileName As String)
      Dim lParser As New YAXLib.YAXSerializer(GetType(ObjectDescriptors))
      Dim lDocNode As String = lParser.Serialize(Me)
      Dim lRes As New XmlDocument
      ' The serialized string is loaded into an XmlDocument so that XmlDocument.Save writes the
      ' file.
      lRes.LoadXml(lDocNode)
      lRes.Save(fileName)
    End Sub

    Public Function GetDescriptor(className As String) As IObjectDescriptor Implements IObjectDescriptors.GetDescriptor
      ' The first object with that class name wins. Returns Nothing if none matches or if the list
      ' is absent.
      Return _objects?.FirstOrDefault(Function(x) x.ClassName = className)
    End Function

  End Class
End Namespace
