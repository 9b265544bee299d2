' Adapts the shared UV viewer's main view model to the package explorer by refreshing it whenever
' materials change. One handler is subscribed to both the manager's MeshSectionMaterialUpdated and
' MeshMaterialUpdated events, and it calls Refresh while ignoring the event data. Both
' subscriptions are removed in OnDispose.
Imports UPK.Utils.Adapters.Objects.Meshes
Imports UPK.Explorer.Meshes.UVs

Namespace Packages.Objects.Meshes
    Public Class UVsViewModel
        Inherits Global.UPK.Explorer.Meshes.UVs.MainViewModel

        Private ReadOnly _manager As IMeshManager

        Public Sub New(value As IMeshAdapter, manager As IMeshManager)
            MyBase.New(value)
            _manager = manager

            ' The manager must be non-null here, or AddHandler throws.
            AddHandler _manager.MeshSectionMaterialUpdated, AddressOf OnMaterialUpdated
            AddHandler _manager.MeshMaterialUpdated, AddressOf OnMaterialUpdated
        End Sub

        Protected Overrides Sub OnDispose()
            If _manager IsNot Nothing Then
                RemoveHandler _manager.MeshSectionMaterialUpdated, AddressOf OnMaterialUpdated
                RemoveHandler _manager.MeshMaterialUpdated, AddressOf OnMaterialUpdated
            End If

            MyBase.OnDispose()
        End Sub

        Private Sub OnMaterialUpdated(sender As Object, e As EventArgs)
            Refresh()
        End Sub
    End Class
End Namespace
