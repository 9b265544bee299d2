' Builds an AnimationLayer object record from an id, a name/class string pair and an empty string.
Namespace FBX.Objects
    Public Class AnimationLayerNode
        Inherits NodeRecord

        Public Sub New(id As Int64)
            MyBase.New("AnimationLayer")
            AddInt64(id)
            AddString("Base Layer", "AnimLayer")
            AddString("")
        End Sub

    End Class
End Namespace
