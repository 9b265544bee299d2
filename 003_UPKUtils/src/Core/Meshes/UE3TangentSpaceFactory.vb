' Builds UE3TangentSpace values from one geometry source, passing the same data and tangent W to
' each per-vertex request. Because W is fixed at construction, every vertex from one factory that
' does not store binormals gets the same tangent W.
Imports UPK.Utils.Meshes

Namespace Core.Meshes
    Public Class UE3TangentSpaceFactory
        Implements IUE3TangentSpaceFactory

        Private ReadOnly _data As IExtendedGeometryData
        Private ReadOnly _tangentW As Single

        Public Sub New(data As IExtendedGeometryData, tangentW As Single?)
            _data = data
            ' Without a value, W defaults to 1, the same W used when binormals are stored.
            If tangentW.HasValue Then
                _tangentW = tangentW.Value
                Return
            End If
            _tangentW = 1.0F
        End Sub

        ''' <summary>
        ''' Each call creates a new object; nothing is cached between calls.
        ''' </summary>
        Public Function GetTangentSpace(vertexIndex As Integer, storesBinormal As Boolean) As UE3TangentSpace Implements IUE3TangentSpaceFactory.GetTangentSpace
            Return New UE3TangentSpace(_data, vertexIndex, storesBinormal, _tangentW)
        End Function
    End Class
End Namespace
