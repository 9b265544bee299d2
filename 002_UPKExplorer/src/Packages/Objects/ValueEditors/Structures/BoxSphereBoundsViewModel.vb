' Shows FBoxSphereBounds as a collection of three entries: Origin at index 0, Extent at 1 and
' Radius at 2. Origin and extent are edited as vectors and the sphere radius as a float. When the
' radius editor saves, its callback writes the new value into the bounds argument passed to the
' constructor.
Imports UPK.Explorer.Packages.Objects.ValueEditors.SimpleTypes
Imports UPK.Utils.Core
Imports UPK.Utils.Core.Meshes

Namespace Packages.Objects.ValueEditors.Structures
    Public Class BoxSphereBoundsViewModel
        Inherits EditableObjectDataCollectionViewModelBase

        Public Sub New(value As FBoxSphereBounds)
            _properties.Add(New IndexedEditableValueViewModel("Origin", 0, 3, New VectorViewModel(value.Origin), True))
            _properties.Add(New IndexedEditableValueViewModel("Extent", 1, 3, New VectorViewModel(value.BoxExtent), True))
            _properties.Add(New IndexedEditableValueViewModel("Radius", 2, 3, New FloatViewModel(value.SphereRadius, Sub(x) value.SphereRadius = x), True))
            ' This runs after all three entries have been added to _properties.
            InitProperties()
        End Sub

        Public Overrides ReadOnly Property DataType As String
            Get
                Return "BoxSphereBounds"
            End Get
        End Property
    End Class
End Namespace
