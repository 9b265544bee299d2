' Declares an FBX geometry node with a numeric Id and a mesh name.
Namespace FBX.Objects
    Public Interface IGeometryNode
#Region "Properties"
        ReadOnly Property Id As Long
        ReadOnly Property MeshName As String
#End Region
    End Interface
End Namespace
