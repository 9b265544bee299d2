' Adds material editing and shadow-casting control on top of the shared mesh section view model. A
' section's material can change in two ways. The EditMaterialCommand asks the manager to edit this
' section's material, and on success marks it dirty and reloads the material and then the
' textures. The manager's MeshMaterialUpdating event swaps the material in any section whose
' current index equals the event's old reference. Shadow casting is offered only when the adapter
' reports a value; toggling it writes to the adapter and flags the manager dirty.
Imports System.Windows.Input
Imports System.Windows.Media.Media3D
Imports UPK.Utils.Adapters.Objects.Meshes
Imports UPK.Utils.ExternalStorages
Imports UPK.Explorer.Meshes.Renders
Imports EVBENIA.Presentation

Namespace Packages.Objects.Meshes
    Public Class MeshSectionViewModel
        Inherits MeshSectionViewModelBase

        Private ReadOnly _manager As IMeshManager
        Private _isDirty As Boolean
        Private _isMaterialDirty As Boolean
        Private _castsShadow As Boolean

        Public Sub New(index As Integer, meshSection As IMeshSectionAdapter, externalStorageResolver As IExternalStorageResolver,
                       center As Point3D, scale As Single,
                       manager As IMeshManager)
            MyBase.New(index, meshSection, externalStorageResolver, center, scale)

            _manager = manager

            ' The subscription lasts until OnDispose removes it. The manager must be non-null, or
            ' AddHandler throws.
            AddHandler _manager.MeshMaterialUpdating, AddressOf OnMeshMaterialUpdating

            EditMaterialCommand = New AsyncRelayCommand(AddressOf EditMaterialCommandExecuteAsync, AddressOf EditMaterialCommandCanExectute)

            ' A null IsShadowEnabled leaves HasCastShadow False and CastsShadow at its default of
            ' False.
            If meshSection.IsShadowEnabled.HasValue Then
                _HasCastShadow = True
                _castsShadow = meshSection.IsShadowEnabled.Value
            End If
        End Sub

        Public Property EditMaterialCommand As ICommand

        Public Property IsMaterialDirty As Boolean
            Get
                Return _isMaterialDirty
            End Get
            Set(value As Boolean)
                If value = _isMaterialDirty Then
                    Return
                End If

                _isMaterialDirty = value
                OnPropertyChanged(NameOf(IsMaterialDirty))
            End Set
        End Property

        Public ReadOnly Property HasCastShadow As Boolean

        Public Property CastsShadow As Boolean
            Get
                Return _castsShadow
            End Get
            Set(value As Boolean)
                If value = _castsShadow Then
                    Return
                End If

                _castsShadow = value
                ' The adapter is updated before the manager is flagged dirty and before listeners
                ' are notified, so observers find the new value already stored.
                _meshSection.UpdateIsShadowEnabled(value)
                _manager.SetIsDirty()
                OnPropertyChanged(NameOf(CastsShadow))
            End Set
        End Property

        Protected Overrides Sub OnDispose()
            If _manager IsNot Nothing Then
                RemoveHandler _manager.MeshMaterialUpdating, AddressOf OnMeshMaterialUpdating
            End If

            MyBase.OnDispose()
        End Sub

        Private Function EditMaterialCommandCanExectute() As Boolean
            Return _manager.CanEditMeshSectionMaterial()
        End Function

        Private Async Function EditMaterialCommandExecuteAsync() As Task
            ' Only a True result sets IsMaterialDirty and reloads the material, then the textures.
            ' A False result leaves the section unchanged.
            If Await _manager.EditMeshSectionMaterial(_meshSection) Then
                IsMaterialDirty = True

                InitMaterial()

                Await InitTextures()
            End If
        End Function

        Private Async Sub OnMeshMaterialUpdating(sender As Object, e As MaterialUpdatedEventArgs)
            ' The comparison uses the referenced object's Index. With no material reference, the
            ' null-conditional chain yields Nothing, so the comparison is Nothing and
            ' GetValueOrDefault gives False. For example, OldRef 5 against a section whose
            ' material index is 5 proceeds, while 7 or a missing material returns.
            If Not (e.OldRef = _meshSection.MaterialReference?.Value?.Index).GetValueOrDefault() Then
                Return
            End If

            ' Unlike the command path, this swap does not set IsMaterialDirty.
            _meshSection.UpdateMaterial(e.NewRef)

            InitMaterial()

            Await InitTextures()
        End Sub
    End Class
End Namespace
