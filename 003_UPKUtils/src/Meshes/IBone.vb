' Declares a skeleton bone with a parent, UE3 translation and rotation, an FBX transform matrix, a
' position comparison with another bone, and printing under a parent index.
Imports System.Numerics
Imports UPK.Utils.Core

Namespace Meshes
    Public Interface IBone

#Region "Properties"
        ReadOnly Property Name As String
        ReadOnly Property Parent As IBone
        ReadOnly Property UE3Translation As FVector
        ReadOnly Property UE3Rotation As FQuat
#End Region

#Region "Methods"
        Function GetFBXTransformMatrix() As Matrix4x4
        Sub Print(parentIndex As Integer)
        Function IsPositionMatch(other As IBone) As Boolean
#End Region

    End Interface
End Namespace
