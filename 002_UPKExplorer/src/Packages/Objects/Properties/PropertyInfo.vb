' Holds a property's name, data type and optional parent, all set once in a constructor and
' exposed read-only. Linked through Parent, these nodes form a chain from a nested property up to
' its root.
Namespace Packages.Objects.Properties
Public Class PropertyInfo
    Implements IPropertyInfo

    Private _Name As String
    Private _DataType As String
    Private _Parent As IPropertyInfo
    Public Sub New(name As String, dataType As String)
        _Name = name
        _DataType = dataType
    End Sub  
    Public Sub New(name As String, dataType As String, parent As IPropertyInfo)
        Me.new(name, dataType)
        _Parent = parent
    End Sub
    Public ReadOnly Property Name As String Implements IPropertyInfo.Name
        Get
            Return _Name
        End Get
    End Property

    Public ReadOnly Property DataType As String Implements IPropertyInfo.DataType
        Get
            Return _DataType
        End Get
    End Property

    Public ReadOnly Property Parent As IPropertyInfo Implements IPropertyInfo.Parent
        Get
            Return _Parent
        End Get
    End Property

    ''' <summary>
    ''' Recurses up the Parent chain. For example, a root "Obj" with a child "Pos" and the separator
    ''' "." gives "Obj.Pos". A node without a parent returns its bare Name.
    ''' </summary>
    Public Function GetPath(separator as string) As String Implements IPropertyInfo.GetPath
        If Parent Is Nothing Then
            Return Name
        End If
        Return $"{Parent.GetPath(separator)}{separator}{Name}"
    End Function
End Class
End Namespace
