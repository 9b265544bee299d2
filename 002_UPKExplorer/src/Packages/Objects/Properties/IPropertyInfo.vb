' Declares a property with a name, a data type and a parent, plus a path built with a
' caller-chosen separator.
Namespace Packages.Objects.Properties
    Public Interface IPropertyInfo

        ReadOnly Property Name As String
        ReadOnly Property DataType As String
        ReadOnly Property Parent As IPropertyInfo
        Function GetPath(ByVal separator As String) As String

    End Interface
End Namespace
