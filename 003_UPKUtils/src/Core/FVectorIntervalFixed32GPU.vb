' Quantizes a position relative to a mesh origin and extension into one signed packed value, and
' decodes it by reversing the same per-axis scaling.
Namespace Core
    Public Class FVectorIntervalFixed32GPU
        Inherits FPackedVectorBase

        ''' <summary>
        ''' Built on first use by ConversionRation and then shared by all instances.
        ''' </summary>
        Private Shared _conversionRation As FVector

        Public Sub New()
        End Sub

        Public Sub New(vector As FVector, meshOrigin As FVector, meshExtension As FVector)
            Dim values = (vector - meshOrigin) / meshExtension * ConversionRation
            ' X and Y use 11-bit fields scaled by 1023, and Z a 10-bit field scaled by 511. For
            ' example, origin plus one full extension on every axis gives 1023, 1023, 511.
            Me.Value = Numerics.PackSignedVector3(values, 11, 11, 10)
        End Sub

        Public Function ToVector(meshOrigin As FVector, meshExtension As FVector) As FVector
            Return Numerics.UnpackSignedVector3(Me.Value, 11, 11, 10) / ConversionRation * meshExtension + meshOrigin
        End Function

        Private Shared ReadOnly Property ConversionRation As FVector
            Get
                If _conversionRation Is Nothing Then
                    _conversionRation = New FVector() With {.X = 1023,
                    .Y = 1023,
                    .Z = 511}
                End If
                Return _conversionRation
            End Get
        End Property
    End Class
End Namespace
