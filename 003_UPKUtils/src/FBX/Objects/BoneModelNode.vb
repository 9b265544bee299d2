' Builds an FBX Model node for one skeleton bone: its id, the bone name, a Root or LimbNode type,
' a version entry, a Properties70 block and shading and culling entries. Local translation and
' rotation are added only when they are supplied.
Imports UPK.Utils.Core

Namespace FBX.Objects
Public Class BoneModelNode
    Inherits NodeRecord

    Sub New(id As Long, boneName As String, isRoot As Boolean, translation As FVector, rotation As FQuat)
        MyBase.New("Model")
        Me.AddInt64(id)
        Me.AddString(boneName, "Model")
        If isRoot Then
            Me.AddString("Root")
        Else
            Me.AddString("LimbNode")
        End If
        Me.AddNode(
            NodeRecord.Create("Version").
            AddInt32(232)
        )
        Dim properties As New NodeRecord("Properties70")
        properties.AddNode(
            NodeRecord.Create("P").AddStrings("ScalingMax", "Vector3D", "Vector", "").
            AddDoubles({0, 0, 0})
        )
        properties.AddNode(
            NodeRecord.Create("P").AddStrings("DefaultAttributeIndex", "int", "Integer", "").
            AddInt32(0)
        )
        ' A missing or IsNull translation leaves out Lcl Translation entirely; Y is negated to
        ' match the mirrored Y used by BoneAdapter.
        If translation IsNot Nothing AndAlso Not translation.IsNull Then
            properties.AddNode(
                NodeRecord.Create("P").AddStrings("Lcl Translation", "Lcl Translation", "", "A").
                AddDoubles({translation.X, -1 * translation.Y, translation.Z})
            )
        End If
        If rotation IsNot Nothing Then
            ' Lcl Rotation takes Euler angles, so the quaternion goes through ToRollPitchYaw and
            ' its X, Y and Z are written in that order.
            Dim euler = rotation.ToRollPitchYaw()
            properties.AddNode(
                NodeRecord.Create("P").AddStrings("Lcl Rotation", "Lcl Rotation", "", "A").
                AddDoubles({euler.X, euler.Y, euler.Z})
            )
        End If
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
