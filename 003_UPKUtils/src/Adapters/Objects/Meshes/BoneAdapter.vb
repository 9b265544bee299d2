' Holds one skeleton bone's name, local translation and rotation taken from a VJointPos, and
' builds its world transform by chaining local matrices up the Parent links. Parent is set after
' construction; a bone left without a parent is treated as the top of the chain.
Imports UPK.Utils.Core.Meshes.Skeletals
Imports System.Numerics


Namespace Adapters.Objects.Meshes
Public Class BoneAdapter 
    Implements IBoneAdapter
    Public ReadOnly Property Name As String Implements IBoneAdapter.Name

    Public ReadOnly Property Translation As Core.FVector Implements IBoneAdapter.Translation

    Public ReadOnly Property Rotation As Core.FQuat Implements IBoneAdapter.Rotation

    Public Property Parent As IBoneAdapter

    Sub New(name As String, pos As VJointPos)

        Me.Name = name
        Me.Translation = pos.Position
        Me.Rotation = pos.Orientation

    End Sub

    Public Function GetTransformMatrix() As System.Numerics.Matrix4x4 Implements IBoneAdapter.GetTransformMatrix

        Dim qX As Single = Me.Rotation.X
        ' Negating the quaternion's Y and W mirrors the rotation across the Y axis, matching the
        ' negated Y of the translation below.
        Dim qY As Single = -1 * Me.Rotation.Y
        Dim qZ As Single = Me.Rotation.Z
        Dim qW As Single = -1 * Me.Rotation.W

        Dim rot As Matrix4x4 = Matrix4x4.CreateFromQuaternion(
                New Quaternion(qX, qY, qZ, qW))
        Dim trans As Matrix4x4 = Matrix4x4.CreateTranslation(
                Me.Translation.X, -1 * Me.Translation.Y, Me.Translation.Z)
        ' System.Numerics uses row vectors, so rot times trans rotates first and then translates;
        ' multiplying by the parent's matrix on the right then moves the local transform into the
        ' parent's space, recursing until a bone with no parent.
        Dim inverseRootMatrix As Matrix4x4 = Matrix4x4.Multiply(
                rot, trans)
        If Me.Parent IsNot Nothing Then
            Return Matrix4x4.Multiply(
                    inverseRootMatrix, Me.Parent.GetTransformMatrix())
        End If
        Return inverseRootMatrix
    End Function


    Public Sub Print(parentIndex As Integer)


    End Sub

    Private Function GT(value As Double) As String
        Return value.ToString().Replace(",", ".")
    End Function

End Class
End Namespace
