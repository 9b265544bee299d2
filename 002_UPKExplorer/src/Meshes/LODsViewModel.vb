' Concrete LOD list view model. It fixes the base class's types to LODViewModel and
' MeshSectionViewModel and creates one LODViewModel per LOD adapter through CreateLODViewModel.
Imports UPK.Explorer.Meshes.Renders
Imports UPK.Utils.Adapters.Objects.Meshes
Imports UPK.Utils.ExternalStorages
Imports UPK.Utils.GameProfiles

Namespace Meshes
    Public Class LODsViewModel
        Inherits LODsViewModelBase(Of LODViewModel, MeshSectionViewModel)

        Public Sub New(value As IMeshAdapter, externalStorageResolver As IExternalStorageResolver, gameComponent As IGameComponent)
            MyBase.New(value, externalStorageResolver, gameComponent)

            ' ReloadAsync runs as the last construction step, after the base constructor has
            ' received all three arguments.
            ReloadAsync()
        End Sub

        ''' <summary>
        ''' Passes the mesh, the LOD adapter, the resolver and the game component straight to each
        ''' new LODViewModel.
        ''' </summary>
        Protected Overrides Function CreateLODViewModel(mesh As IMeshAdapter, value As IMeshLODAdapter, externalStorageResolver As IExternalStorageResolver,
                                              gameComponent As IGameComponent) As LODViewModel
            Return New LODViewModel(mesh, value, externalStorageResolver, gameComponent)
        End Function
    End Class
End Namespace
