' Builds the editable property list for a static mesh. It holds at most one entry, the bounds,
' shown in a box-sphere bounds editor when the adapter has them. Without bounds the list stays
' empty, but InitProperties still runs.
Imports UPK.Utils.Adapters.Objects.Meshes
Imports UPK.Explorer.Packages.Objects.ValueEditors
Imports UPK.Explorer.Packages.Objects.ValueEditors.Structures

Namespace Packages.Objects.Meshes
    Public Class StaticMeshDataViewModel
        Inherits EditableObjectDataCollectionViewModelBase

        Public Sub New(mesh As IStaticMeshAdapter)
            If mesh.Bounds IsNot Nothing Then
                _properties.Add(New NamedEditableValueViewModel("Bounds",
                                New BoxSphereBoundsViewModel(mesh.Bounds),
                                True))
            End If

            InitProperties()
        End Sub

        Public Overrides ReadOnly Property DataType As String
            Get
                Return "StaticMesh data"
            End Get
        End Property
    End Class
End Namespace
