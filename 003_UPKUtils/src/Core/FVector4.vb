Namespace Core
    ''' <summary>
    ''' A four-component vector used while packing and unpacking normals. It is not stored as such
    ''' in a package.
    ''' </summary>
    Public Class FVector4

        Public Property X As Single

        Public Property Y As Single

        Public Property Z As Single

        Public Property W As Single

        Public Sub New()
        End Sub

        Public Sub New(x As Single, y As Single, z As Single, w As Single)
            Me.X = x
            Me.Y = y
            Me.Z = z
            Me.W = w
        End Sub

        ''' <summary>
        ''' Drops W.
        ''' </summary>
        Public Function ToVector() As FVector
            Return New FVector(X, Y, Z)
        End Function

        ' All four components, W included, take the same number.
        Public Shared Operator /(a As FVector4, value As Single) As FVector4
            Return New FVector4(a.X / value, a.Y / value, a.Z / value, a.W / value)
        End Operator

        Public Shared Operator -(a As FVector4, value As Single) As FVector4
            Return New FVector4(a.X - value, a.Y - value, a.Z - value, a.W - value)
        End Operator

    End Class
End Namespace
