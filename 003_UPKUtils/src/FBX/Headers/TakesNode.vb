Namespace FBX.Headers

    ''' <summary>
    ''' The closing "Takes" block, with no take selected.
    ''' </summary>
    Public Class TakesNode
        Inherits NodeRecord

        Public Sub New()
            MyBase.New("Takes")

            AddNode(NodeRecord.Create("Current").AddString(""))
        End Sub
    End Class

End Namespace
