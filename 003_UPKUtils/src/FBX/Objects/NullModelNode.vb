' Builds an FBX Model node of type Null, named by the first argument and keyed by the id, with
' version 232, a Properties70 block holding only ScalingMax, and the same shading and culling
' entries as the bone model node. Unlike the mesh node it has no MultiLayer or MultiTake children.
Namespace FBX.Objects
Public Class NullModelNode
    Inherits NodeRecord

    Sub New(meshName As String, id As Long)
        MyBase.New("Model")
        Me.AddInt64(id)
        Me.AddString(meshName, "Model")
        Me.AddString("Null")
        Me.AddNode(
            NodeRecord.Create("Version").
            AddInt32(232)
        )
        Dim properties As New NodeRecord("Properties70")
        properties.AddNode(
            NodeRecord.Create("P").AddStrings("ScalingMax", "Vector3D", "Vector", "").
            AddDoubles({0, 0, 0})
        )

        Me.AddNode(properties)
        Me.AddNode(
            NodeRecord.Create("Shading").
            AddBool(89)
        )
        Me.AddNode(
            NodeRecord.Create("Culling").
            AddString("CullingOff")
        )
    End Sub
End Class
End Namespace
