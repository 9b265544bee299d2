' Bone built from a joint's position and orientation that produces FBX-space matrices by negating
' the Y translation and the quaternion's Y and W components. Its world matrix composes the local
' rotation-then-translation with the parent's world matrix, recursing up the parent chain.
Namespace Meshes
Public Class UE3Bone
    Inherits BoneBase

    Public Sub New(name As String, pos As Core.Meshes.Skeletals.VJointPos)
        MyBase.New(name)
        _UE3Translation = pos.Position
        _UE3Rotation = pos.Orientation
    End Sub

    Private _fbxTransformMatrix As System.Numerics.Matrix4x4?

    Private _UE3Translation As UPK.Utils.Core.FVector
    Public Overrides ReadOnly Property UE3Translation As UPK.Utils.Core.FVector
        Get
            Return _UE3Translation
        End Get
    End Property

    Private _UE3Rotation As UPK.Utils.Core.FQuat
    Public Overrides ReadOnly Property UE3Rotation As UPK.Utils.Core.FQuat
        Get
            Return _UE3Rotation
        End Get
    End Property

    ''' <summary>
    ''' Computed on the first call and cached, so it reflects the Parent chain as it was at that
    ''' time. A root bone's matrix is just its local matrix.
    ''' </summary>
    Public Overrides Function GetFBXTransformMatrix() As System.Numerics.Matrix4x4
        If _fbxTransformMatrix Is Nothing Then
            Dim rotationMatrix = System.Numerics.Matrix4x4.CreateFromQuaternion(New System.Numerics.Quaternion(UE3Rotation.X, -1 * UE3Rotation.Y, UE3Rotation.Z, -UE3Rotation.W))
            Dim translationMatrix = System.Numerics.Matrix4x4.CreateTranslation(UE3Translation.X, -1 * UE3Translation.Y, UE3Translation.Z)
            Dim bonematrix = System.Numerics.Matrix4x4.Multiply(rotationMatrix, translationMatrix)
            If Parent Is Nothing Then
                _fbxTransformMatrix = bonematrix
            Else
                ' Local first, then parent: under the row-vector convention this places the bone
                ' in its parent's space.
                _fbxTransformMatrix = System.Numerics.Matrix4x4.Multiply(bonematrix, Parent.GetFBXTransformMatrix)
            End If
        End If
        Return _fbxTransformMatrix.Value
    End Function


    ''' <summary>
    ''' Rebuilds on every call the same local matrix used as the first step of
    ''' GetFBXTransformMatrix, with no caching and no parent.
    ''' </summary>
    Protected Overrides Function GetLocalMatrix() As System.Numerics.Matrix4x4
        Dim rotationMatrix = System.Numerics.Matrix4x4.CreateFromQuaternion(New System.Numerics.Quaternion(UE3Rotation.X, -1 * UE3Rotation.Y, UE3Rotation.Z, -UE3Rotation.W))
        Dim translationMatrix = System.Numerics.Matrix4x4.CreateTranslation(UE3Translation.X, -1 * UE3Translation.Y, UE3Translation.Z)
        Return System.Numerics.Matrix4x4.Multiply(rotationMatrix, translationMatrix)
    End Function

End Class
End Namespace
