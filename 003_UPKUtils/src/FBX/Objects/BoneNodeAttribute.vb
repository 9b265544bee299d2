' Builds the NodeAttribute record for a bone: the root bone gets type Root with TypeFlags Null,
' Skeleton and Root, while every other bone is a LimbNode flagged only as Skeleton.
Namespace FBX.Objects
Public Class BoneNodeAttribute
    Inherits NodeAttribute

    Sub New(id As Long, boneName As String, isRoot As Boolean)
        MyBase.New(id)
        Me.AddString(boneName, "NodeAttribute")
        If isRoot Then
            Me.AddString("Root")
            Me.AddNode(
                NodeRecord.Create("TypeFlags").
                AddString("Null").AddString("Skeleton").
                AddString("Root")
            )
        Else
            Me.AddString("LimbNode")
            Me.AddNode(
                NodeRecord.Create("TypeFlags").
                AddString("Skeleton")
            )
        End If
    End Sub
End Class
End Namespace
