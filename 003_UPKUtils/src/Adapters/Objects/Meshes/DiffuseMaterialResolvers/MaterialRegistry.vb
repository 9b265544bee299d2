' Records material reference indices so a caller can tell whether a material has already been
' registered.
Namespace Adapters.Objects.Meshes.DiffuseMaterialResolvers
    Public Class MaterialRegistry
        Private _references As List(Of Integer) = New List(Of Integer)()

        ''' <summary>
        ''' Compares by Index only, with a linear scan on each call. Registering index 7 returns
        ''' True; registering 7 again returns False and adds nothing.
        ''' </summary>
        Public Function TryRegister(materialRef As IObjectReferenceAdapter) As Boolean
            If _references.Any(Function(x) x = materialRef.Index) Then
                Return False
            Else
                _references.Add(materialRef.Index)

                Return True
            End If
        End Function
    End Class
End Namespace
