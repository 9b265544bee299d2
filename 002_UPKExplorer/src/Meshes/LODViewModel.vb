' Plugs MeshSectionViewModel into the generic LOD view model base by supplying the factory the
' base uses to build one section view model per mesh section, and triggers section creation once
' construction reaches the derived class.
Imports System.Windows.Media.Media3D
Imports UPK.Explorer.Meshes.Renders
Imports UPK.Utils
Imports UPK.Utils.Adapters.Objects.Meshes
Imports UPK.Utils.ExternalStorages
Imports UPK.Utils.GameProfiles

Namespace Meshes
    Public Class LODViewModel
        Inherits LODViewModelBase(Of MeshSectionViewModel)

        Public Sub New(mesh As IMeshAdapter, value As IMeshLODAdapter, externalStorageResolver As IExternalStorageResolver, gameComponent As IGameComponent)
            MyBase.New(mesh, value, externalStorageResolver, gameComponent)

            ' InitializeSections is called from this constructor rather than from the base one, so
            ' the factory override below is only invoked after this object's own construction has
            ' reached this point.
            InitializeSections()
        End Sub

        Protected Overrides Function CreateMeshSectionViewModel(index As Integer,
                                                                meshSection As IMeshSectionAdapter,
                                                                externalStorageResolver As IExternalStorageResolver,
                                                                center As Point3D,
                                                                scale As Single) As MeshSectionViewModel
            ' Center and scale are passed through unchanged, so every section built for this LOD
            ' shares the values the caller supplies.
            Return New MeshSectionViewModel(index, meshSection, externalStorageResolver, center, scale)
        End Function
    End Class
End Namespace
