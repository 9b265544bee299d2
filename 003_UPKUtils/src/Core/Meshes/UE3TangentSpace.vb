Imports UPK.Utils.Meshes

Namespace Core.Meshes
    ''' <summary>
    ''' Packed tangent frame for one vertex. Binormal stays Nothing unless storesBinormal is set.
    ''' </summary>
    Public Class UE3TangentSpace
        Private _Normal As FPackedNormal
        Private _Binormal As FPackedNormal
        Private _Tangent As FPackedNormal

        Public Sub New(data As IExtendedGeometryData, vertexIndex As Integer, storesBinormal As Boolean, tangentW As Single)
            ' All three vectors get W 1 here, and tangentW is ignored.
            If storesBinormal Then
                _Normal = New FPackedNormal(data.Normals(vertexIndex), 1)
                _Binormal = New FPackedNormal(data.Binormals(vertexIndex), 1)
                _Tangent = New FPackedNormal(data.Tangents(vertexIndex), 1)
                Return
            End If
            ' The binormal is dropped and its handedness goes into the normal's W. W is -1 when
            ' the given binormal points along Normal × Tangent, and +1 otherwise, including a zero
            ' dot product.
            Dim binorm As FVector = FVector.Cross(data.Normals(vertexIndex), data.Tangents(vertexIndex))
            Dim packedW As Single = If(FVector.Dot(data.Binormals(vertexIndex), binorm) > 0.0F, -1, 1)
            _Normal = New FPackedNormal(data.Normals(vertexIndex), packedW)
            _Tangent = New FPackedNormal(data.Tangents(vertexIndex), tangentW)
        End Sub

        Public ReadOnly Property Normal As FPackedNormal
            Get
                Return _Normal
            End Get
        End Property

        Public ReadOnly Property Binormal As FPackedNormal
            Get
                Return _Binormal
            End Get
        End Property

        Public ReadOnly Property Tangent As FPackedNormal
            Get
                Return _Tangent
            End Get
        End Property
    End Class
End Namespace
