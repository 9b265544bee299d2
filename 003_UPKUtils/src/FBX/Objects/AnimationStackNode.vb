' Builds an AnimationStack object record with the given id, a name/class string pair, an empty
' string and a Properties70 child whose single P entry holds a Description string.
Namespace FBX.Objects
    Public Class AnimationStackNode
        Inherits NodeRecord

        Public Sub New(id As Int64)
            MyBase.New("AnimationStack")
            AddInt64(id)
            AddString("Unreal Matinee Take", "AnimStack")
            AddString("")

            Dim props70 = New NodeRecord("Properties70")

            props70.AddNode(NodeRecord.Create("P").AddStrings(
                            {
                                "Description", "KString", "", "", "Animation Take for Unreal Matinee."
                            }))

            AddNode(props70)
        End Sub

    End Class
End Namespace
