Imports System.IO
Imports System.Xml
Imports YAXLib
Imports YAXLib.Attributes
Imports YAXLib.Enums

Namespace GamePatches
''' <summary>
''' Mod info class.
''' </summary>
<YAXSerializableType(FieldsToSerialize:=YAXSerializationFields.AttributedFieldsOnly)>
<YAXSerializeAs("ModInfo")>
Public Class ModInfo

    ''' <summary>
    ''' Stored as a "name" attribute on the ModInfo element. A missing attribute is ignored and
    ''' leaves Name as Nothing.
    ''' </summary>
    <YAXSerializableField>
    <YAXAttributeForClass>
    <YAXErrorIfMissed(YAXExceptionTypes.Ignore)>
    <YAXSerializeAs("name")>
    Private _name As String

    ''' <summary>
    ''' Initializes a new instance of the <see cref="ModInfo"/> class.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the <see cref="ModInfo"/> class.
    ''' </summary>
    ''' <param name="name">The name.</param>
    Public Sub New(ByVal name As String)
        _name = name
    End Sub

    ''' <summary>
    ''' Gets the name.
    ''' </summary>
    Public ReadOnly Property Name As String
        Get
            Return _name
        End Get
    End Property

    ''' <summary>
    ''' Reads values from XML file.
    ''' </summary>
    ''' <param name="dir">The directory.</param>
    ''' <returns>ModInfo.</returns>
    Public Shared Function FromXmlFile(dir As DirectoryInfo) As ModInfo
        ' The file name is fixed by UConstants, so each directory holds at most one mod info file.
        Dim filePath = Path.Combine(dir.FullName, UConstants.ModInfoFileName)

        Dim doc As New XmlDocument
        ' The file is parsed here first, so malformed XML throws an XmlException before YAXLib
        ' sees it.
        doc.Load(filePath)

        ' Deserialize returns Object, which is converted to ModInfo implicitly.
        Return New YAXSerializer(GetType(ModInfo)).Deserialize(doc.InnerXml)
    End Function

    ''' <summary>
    ''' Write values to XML file.
    ''' </summary>
    ''' <param name="dir"> The directory.</param>
    Public Sub ToXmlFile(dir As DirectoryInfo)
        Dim filePath = Path.Combine(dir.FullName, UConstants.ModInfoFileName)

        Dim xml = New YAXSerializer(GetType(ModInfo)).Serialize(Me)
        Dim doc As New XmlDocument
        doc.LoadXml(xml)

        ' Save replaces any existing file at this path.
        doc.Save(filePath)
    End Sub
End Class
End Namespace
