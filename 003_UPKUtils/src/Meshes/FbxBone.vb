' Wraps a bone's FBX transform matrix and derives its UE3 translation and rotation relative to the
' parent bone. The parent-relative matrix is this bone's matrix multiplied by the inverse of the
' parent's matrix. The UE3 values are computed on first read and then cached.
Imports UPK.Utils.Core.Meshes
Imports UPK.Utils.Core

Namespace Meshes
Public Class FBXBone
    Inherits BoneBase

    Private ReadOnly _fbxTransformMatrix As System.Numerics.Matrix4x4
    Private _ue3translation As FVector
    Private _ue3rotation As FQuat
    ''' <summary>
    ''' Becomes True after the first Initialize. Parent must therefore be assigned before
    ''' UE3Translation or UE3Rotation is first read, because later parent changes are not picked up.
    ''' </summary>
    Private _isInitialized As Boolean

    Public Sub New(name As String, fbxTransformMatrix As System.Numerics.Matrix4x4)
        MyBase.New(name)
        _fbxTransformMatrix = fbxTransformMatrix
    End Sub

    Public Overrides ReadOnly Property UE3Translation As FVector
        Get
            Initialize()

            Return _ue3translation
        End Get
    End Property

    Public Overrides ReadOnly Property UE3Rotation As FQuat
        Get
            Initialize()

            Return _ue3rotation
        End Get
    End Property

    Public Overrides Function GetFBXTransformMatrix() As System.Numerics.Matrix4x4
        Return _fbxTransformMatrix
    End Function
    Public Sub Initialize()
        If Not _isInitialized Then
            Dim transformMatrix As System.Numerics.Matrix4x4 = _fbxTransformMatrix
            If Parent IsNot Nothing Then
                Dim globalParentInverse As System.Numerics.Matrix4x4 = System.Numerics.Matrix4x4.Identity
                ' If the parent matrix cannot be inverted, the bone's own matrix is used
                ' unchanged.
                If System.Numerics.Matrix4x4.Invert(Parent.GetFBXTransformMatrix(), globalParentInverse) Then
                    transformMatrix = System.Numerics.Matrix4x4.Multiply(transformMatrix, globalParentInverse)
                End If
            End If
            Dim translation As System.Numerics.Vector3 = transformMatrix.Translation
            Dim rotation As System.Numerics.Quaternion = System.Numerics.Quaternion.CreateFromRotationMatrix(transformMatrix)

            ' Converts to the UE3 convention by negating the translation's Y and the quaternion's
            ' Y and W.
            _ue3rotation = New FQuat(rotation.X, -rotation.Y, rotation.Z, -rotation.W)
            _ue3translation = New FVector(translation.X, -translation.Y, translation.Z)
            _isInitialized = True
        End If
    End Sub
    ''' <summary>
    ''' Repeats the parent-relative calculation from Initialize on every call, without caching, and
    ''' returns the matrix instead of UE3 values.
    ''' </summary>
    Protected Overrides Function GetLocalMatrix() As System.Numerics.Matrix4x4
        Dim transformMatrix As System.Numerics.Matrix4x4 = _fbxTransformMatrix
        If Parent IsNot Nothing Then
            Dim globalParentInverse As System.Numerics.Matrix4x4 = System.Numerics.Matrix4x4.Identity
            If System.Numerics.Matrix4x4.Invert(Parent.GetFBXTransformMatrix(), globalParentInverse) Then
                transformMatrix = System.Numerics.Matrix4x4.Multiply(transformMatrix, globalParentInverse)
            End If
        End If
        Return transformMatrix
    End Function
End Class
End Namespace
