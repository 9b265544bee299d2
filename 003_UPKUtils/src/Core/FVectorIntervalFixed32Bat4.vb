' Quantizes a position as an offset from a mesh origin divided by the mesh extension, packs it
' into three unsigned 10-bit fields scaled by 1023, and decodes it by reversing the same steps.
Namespace Core
    Public Class FVectorIntervalFixed32Bat4
        Inherits FPackedVectorBase

        Public Const ConversionRatio As Integer = 1023

        Public Sub New()
        End Sub

        Public Sub New(vector As FVector, meshOrigin As FVector, meshExtension As FVector)
            ' Example: with origin 0 and extension 10, an X of 5 gives 5 / 10 * 1023 = 511.5
            ' before packing.
            Dim values = (vector - meshOrigin) / meshExtension * ConversionRatio
            Me.Value = Numerics.PackUnsignedVector3(values, 10, 10, 10)
        End Sub

        Public Function ToVector(meshOrigin As FVector, meshExtension As FVector) As FVector
            Return Numerics.UnpackUnsignedVector3(Me.Value, 10, 10, 10) / ConversionRatio * meshExtension + meshOrigin
        End Function
    End Class
End Namespace
