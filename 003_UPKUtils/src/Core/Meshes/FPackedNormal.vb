' Packs a vector whose components lie in -1..1, plus a W value, into four 8-bit unsigned fields,
' and unpacks them back.
Namespace Core.Meshes
    Public Class FPackedNormal
        Inherits FPackedVectorBase

        Public Sub New()

        End Sub

        Public Sub New(vector As FVector, w As Single)
            ' Maps -1..1 onto 0..255. For example, 0 becomes 127.5 and 1 becomes 255 before
            ' packing.
            Dim vx3 = (vector + 1) * 127.5F
            MyBase.Value = Numerics.PackUnsignedVector4(vx3, (w + 1) * 127.5F, 8, 8, 8, 8)
        End Sub

        Public Function ToVector() As FVector
            Return Numerics.UnpackUnsignedVector3(MyBase.Value, 8, 8, 8) / 127.5F - 1
        End Function

        Public Function ToVector4() As FVector4
            Return Numerics.UnpackUnsignedVector4(MyBase.Value, 8, 8, 8, 8) / 127.5F - 1
        End Function
    End Class
End Namespace
