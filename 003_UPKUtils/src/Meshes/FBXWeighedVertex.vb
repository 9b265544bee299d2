' Holds one vertex's weight for a named bone, clamped to 0..1 and exposed both as that double and
' as a byte scaled by 255.
Imports System.Diagnostics

Namespace Meshes
<DebuggerDisplay("{ToString}")>
Public Class FBXWeighedVertex
    Inherits WeighedVertexBase

    Private ReadOnly _doubleValue As Double

    Public Sub New(vertexIndex As Integer, boneName As String, boneWeight As Double)
        MyBase.New(vertexIndex, boneName)

        _doubleValue = boneWeight
        ' Clamping keeps the byte conversion in range: 1.2 would give 306 and make CByte overflow.
        ' With clamping, 1.0 gives 255, and 0.5 gives 127.5, which rounds to 128.
        If _doubleValue < 0 Then _doubleValue = 0
        If _doubleValue > 1 Then _doubleValue = 1
    End Sub

    Public Overrides ReadOnly Property BoneWeightDouble As Double
        Get
            Return _doubleValue
        End Get
    End Property

    Public Overrides ReadOnly Property BoneWeightByte As Byte
        Get
            Return CByte(_doubleValue * 255)
        End Get
    End Property

End Class
End Namespace
