' Bone weight stored as a single byte, with a fractional view derived from it.
Namespace Meshes
''' <summary>
''' Returns Byte values for bone weight.
''' </summary>
<System.Diagnostics.DebuggerDisplay("{ToString}")>
Public Class UE3WeighedVertex
    Inherits WeighedVertexBase

    Private _byteValue As Byte

   Public Sub New(vertexIndex As Integer, boneName As String, boneWeightByte As Byte)
      MyBase.New(vertexIndex, boneName)
      _byteValue = boneWeightByte
   End Sub

    ''' <summary>
    ''' Scales the byte to the range 0 to 1 by dividing by 255: 255 gives 1.0 and 51 gives 0.2.
    ''' </summary>
    Public Overrides ReadOnly Property BoneWeightDouble As Double
        Get
            Return _byteValue / Byte.MaxValue
        End Get
    End Property

    Public Overrides ReadOnly Property BoneWeightByte As Byte
        Get
            Return _byteValue
        End Get
    End Property

   ''' <summary>
   ''' Adds to the stored byte, so later reads of both weight properties reflect the sum.
   ''' </summary>
   Public Sub AddWeight(value As Byte)
      _byteValue += value
   End Sub

End Class
End Namespace
