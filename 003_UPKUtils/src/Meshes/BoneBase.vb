' Abstract base for skeleton bones. It stores a fixed name and a settable parent, and leaves
' translation, rotation and matrix calculation to subclasses. It also compares two bones by name,
' translation and rotation.
Imports UPK.Utils.Core
Imports UPK.Utils.Meshes
Imports System.Numerics
Namespace Meshes
<DebuggerDisplay("{Name}")>
Public MustInherit Class BoneBase
    Implements IBone

    Private _Name As String
    Public ReadOnly Property Name As String Implements IBone.Name
        Get
            Return _Name
        End Get
    End Property
    Public Property Parent As IBone Implements IBone.Parent

    Public MustOverride ReadOnly Property UE3Translation As FVector Implements IBone.UE3Translation
    Public MustOverride ReadOnly Property UE3Rotation As FQuat Implements IBone.UE3Rotation
    Public MustOverride Function GetFBXTransformMatrix() As Matrix4x4 Implements IBone.GetFBXTransformMatrix
    Protected MustOverride Function GetLocalMatrix() As Matrix4x4

    Sub New(name As String)
        _Name = name
    End Sub

    Public Sub Print(parentIndex As Integer) Implements IBone.Print
    End Sub
    Private Function GT(value As Double) As String
        Return Numerics.GetString(value, 4)
    End Function
    Public Function IsPositionMatch(other As IBone) As Boolean Implements IBone.IsPositionMatch
        If other Is Nothing Then Return False
        ' Names must match exactly, since <> is case-sensitive under VB's default Option Compare
        ' Binary.
        If Name <> other.Name Then Return False
        If Not UE3Translation.Equals(other.UE3Translation, 2) Then Return False
        ' Rotation matches if it equals the other bone's rotation either as it is or after
        ' Reverse(), each time with the same precision argument 2 used for translation.
        If Not UE3Rotation.Equals(other.UE3Rotation, 2) AndAlso Not UE3Rotation.Equals(other.UE3Rotation.Reverse(), 2) Then Return False
        Return True
    End Function
End Class
End Namespace
