Imports UPK.Utils.FBX.Properties

Namespace FBX.Objects
''' <summary>
''' A "NodeAttribute" object record; BoneNodeAttribute and CameraNodeAttribute build the written
''' ones.
''' </summary>
Public Class NodeAttribute
    Inherits NodeRecord

    ''' <summary>
    ''' Wraps a record read from a file; its first Int64 property is the id, and First throws if
    ''' there is none.
    ''' </summary>
    Public Sub New(node As NodeRecord)
        MyBase.New(node)
        _Id = Properties.OfType(Of Int64Property).First()._value
    End Sub

    ''' <summary>
    ''' Starts a new record with its id as the first property.
    ''' </summary>
    Protected Sub New(id As Long)
        MyBase.New("NodeAttribute")
        _Id = id
        AddInt64(id)
    End Sub

    Public ReadOnly Property Id As Long

End Class
End Namespace
