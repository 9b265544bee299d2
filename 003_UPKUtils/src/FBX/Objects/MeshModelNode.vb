' Builds an FBX Model node of type Mesh, named after the mesh and keyed by the id, with version
' 232, a Properties70 block holding only DefaultAttributeIndex 0 and InheritType 1, and fixed
' layer, take, shading and culling children.
Namespace FBX.Objects
Public Class MeshModelNode
    Inherits NodeRecord

    ''' <summary>
    ''' Takes the name before the id, the reverse of BoneModelNode's constructor, so callers must
    ''' pass them in this order.
    ''' </summary>
    Sub New(meshName As String, id As Long)
        MyBase.New("Model")
        Me.AddInt64(id)
        Me.AddString(meshName, "Model")
        Me.AddString("Mesh")
        Me.AddNode(
            NodeRecord.Create("Version").
            AddInt32(232)
        )
        Dim properties As New NodeRecord("Properties70")

        properties.AddNode(
            NodeRecord.Create("P").AddStrings("DefaultAttributeIndex", "int", "Integer", "").
            AddInt32(0)
        )
        properties.AddNode(
            NodeRecord.Create("P").AddStrings("InheritType", "enum", "", "").
            AddInt32(1)
        )
        Me.AddNode(properties)
        Me.AddNode(
            NodeRecord.Create("MultiLayer").
            AddInt32(0)
        )
        Me.AddNode(
            NodeRecord.Create("MultiTake").
            AddInt32(0)
        )
        Me.AddNode(
            NodeRecord.Create("Shading").
            AddBool(1)
        )
        Me.AddNode(
            NodeRecord.Create("Culling").
            AddString("CullingOff")
        )
    End Sub
End Class
End Namespace
