' Specializes the shared LOD view model so that each mesh section becomes a MeshSectionViewModel
' sharing this LOD's mesh manager. It also adds a command that imports an FBX into the LOD, with
' both execution and availability decided by the manager.
Imports System.Windows.Input
Imports System.Windows.Media.Media3D
Imports UPK.Utils.Adapters.Objects.Meshes
Imports UPK.Utils.ExternalStorages
Imports UPK.Utils.GameProfiles
Imports UPK.Explorer.Meshes
Imports EVBENIA.Presentation

Namespace Packages.Objects.Meshes
    Public Class LODViewModel
        Inherits LODViewModelBase(Of MeshSectionViewModel)

        Private ReadOnly _manager As IMeshManager

        Public Sub New(mesh As IMeshAdapter, value As IMeshLODAdapter, externalStorageResolver As IExternalStorageResolver, gameComponent As IGameComponent, manager As IMeshManager)
            MyBase.New(mesh, value, externalStorageResolver, gameComponent)

            _manager = manager

            ImportFBXCommand = New AsyncRelayCommand(AddressOf ImportFBXCommandExecuteAsync, AddressOf ImportFBXCommandCanExectute)

            ' Sections are built here, after _manager is assigned, instead of in the base
            ' constructor. Any section created before that point would be handed a null manager by
            ' CreateMeshSectionViewModel.
            InitializeSections()
        End Sub

        Public Property ImportFBXCommand As ICommand

        Protected Overrides Function CreateMeshSectionViewModel(index As Integer, meshSection As IMeshSectionAdapter, externalStorageResolver As IExternalStorageResolver, center As Point3D, scale As Single) As MeshSectionViewModel
            Return New MeshSectionViewModel(index, meshSection, externalStorageResolver, center, scale, _manager)
        End Function

        Private Function ImportFBXCommandExecuteAsync() As Task
            ' The import targets this specific LOD of the owning mesh. The command is enabled only
            ' while the manager's CanImportFBX returns True.
            Return _manager.ImportFBXAsync(_mesh, _value)
        End Function

        Private Function ImportFBXCommandCanExectute() As Boolean
            Return _manager.CanImportFBX()
        End Function
    End Class
End Namespace
