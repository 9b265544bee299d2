' Declares the id remappings of a game as a set of package remappings that can be saved to XML.
Namespace GameProfiles.IdRemappings
    Public Interface IGameRemapping

#Region "Properties"
        ReadOnly Property Packages As IEnumerable(Of IPackageRemapping)
#End Region

#Region "Methods"
        Sub ToXmlFile(fileName As String)
#End Region

    End Interface
End Namespace
