' Declares mesh editing: events around material updates, swapping one material reference for
' another, asynchronous FBX import into a mesh and LOD, and Boolean-result section material
' editing. It also declares marking as dirty, with Can methods that report whether the matching
' actions are available.
Imports UPK.Utils.Adapters.Objects.Meshes

Namespace Packages.Objects.Meshes
    Public Interface IMeshManager

        Event MeshSectionMaterialUpdated As EventHandler
        Event MeshMaterialUpdating As EventHandler(Of MaterialUpdatedEventArgs)
        Event MeshMaterialUpdated As EventHandler
        Sub EditMeshMaterial(ByVal oldRef As Integer, ByVal newRef As Integer)
        Function ImportFBXAsync(ByVal mesh As IMeshAdapter, ByVal lod As IMeshLODAdapter) As Task
        Function CanImportFBX() As Boolean
        Function EditMeshSectionMaterial(ByVal section As IMeshSectionAdapter) As Task(Of Boolean)
        Sub SetIsDirty()
        Function CanEditMeshSectionMaterial() As Boolean

    End Interface
End Namespace
