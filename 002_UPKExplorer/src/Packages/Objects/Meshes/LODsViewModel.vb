' Lists a mesh's LODs, overriding the factory so that each LOD view model is a LODViewModel
' carrying the mesh manager, which it then passes on to its sections.
Imports UPK.Utils.Adapters.Objects.Meshes
Imports UPK.Utils.ExternalStorages
Imports UPK.Utils.GameProfiles
Imports UPK.Explorer.Meshes

Namespace Packages.Objects.Meshes
    Public Class LODsViewModel
        Inherits LODsViewModelBase(Of LODViewModel, MeshSectionViewModel)

        Private ReadOnly _manager As IMeshManager

        Public Sub New(value As IMeshAdapter, externalStorageResolver As IExternalStorageResolver, gameComponent As IGameComponent, manager As IMeshManager)
            MyBase.New(value, externalStorageResolver, gameComponent)

            _manager = manager
            ' Reloading starts only once _manager is set, because CreateLODViewModel hands
            ' _manager to every LOD it builds.
            ReloadAsync()
        End Sub

        Protected Overrides Function CreateLODViewModel(mesh As IMeshAdapter, value As IMeshLODAdapter, externalStorageResolver As IExternalStorageResolver, gameComponent As IGameComponent) As LODViewModel
            Return New LODViewModel(mesh, value, externalStorageResolver, gameComponent, _manager)
        End Function
    End Class
End Namespace
