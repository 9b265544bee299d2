' Builds the editable property list for a skeletal mesh's general data. It adds one named entry
' for each value the adapter actually has, in a fixed order from Radius to Rotation, and skips any
' that are missing. The list can therefore hold anywhere from zero to five entries. InitProperties
' is called once, after every entry has been added.
Imports UPK.Utils.Adapters.Objects.Meshes
Imports UPK.Explorer.Packages.Objects.ValueEditors
Imports UPK.Explorer.Packages.Objects.ValueEditors.Structures
Imports UPK.Explorer.Packages.Objects.ValueEditors.SimpleTypes

Namespace Packages.Objects.Meshes
    Public Class SkeletalMeshDataViewModel
        Inherits EditableObjectDataCollectionViewModelBase

        Public Sub New(mesh As ISkeletalMeshAdapter)
            ' mesh is not null-checked, so Nothing fails on this first member access. Radius uses
            ' the HasRadius flag instead of a null test, and float edits flow back through the
            ' lambda that assigns mesh.Radius.
            If mesh.HasRadius Then
                _properties.Add(New NamedEditableValueViewModel("Radius",
                                New FloatViewModel(mesh.Radius, Sub(x) mesh.Radius = x),
                                True))
            End If

            ' Bounds, Offset, Origin and Rotation are each included only when the adapter returns
            ' a non-null object for them.
            If mesh.Bounds IsNot Nothing Then
                _properties.Add(New NamedEditableValueViewModel("Bounds",
                                New BoxSphereBoundsViewModel(mesh.Bounds),
                                True))
            End If

            If mesh.Offset IsNot Nothing Then
                _properties.Add(New NamedEditableValueViewModel("Offset",
                                New VectorViewModel(mesh.Offset),
                                True))
            End If

            If mesh.MeshOrigin IsNot Nothing Then
                _properties.Add(New NamedEditableValueViewModel("Origin",
                                New VectorViewModel(mesh.MeshOrigin),
                                True))
            End If

            If mesh.MeshRotation IsNot Nothing Then
                _properties.Add(New NamedEditableValueViewModel("Rotation",
                                New RotatorViewModel(mesh.MeshRotation),
                                True))
            End If

            InitProperties()
        End Sub

        Public Overrides ReadOnly Property DataType As String
            Get
                Return "SkeletalMesh data"
            End Get
        End Property
    End Class
End Namespace
