Imports UPK.Explorer.Packages.Objects.ValueEditors.SimpleTypes
Imports UPK.Utils.Core

Namespace Packages.Objects.ValueEditors.Structures
    Public Class BoxViewModel
        Inherits EditableObjectDataCollectionViewModelBase

        Public Sub New(value As FBox)
            ' Each entry gets its position and the total of 3, as in BoxSphereBoundsViewModel.
            _properties.Add(New IndexedEditableValueViewModel("Min", 0, 3, New VectorViewModel(value.Min), True))
            _properties.Add(New IndexedEditableValueViewModel("Max", 1, 3, New VectorViewModel(value.Max), True))
            ' The validity flag is the one byte FBox.Update writes.
            _properties.Add(New IndexedEditableValueViewModel("IsValid", 2, 3, New BoolAsByteViewModel(value.IsValid, AddressOf value.Update), True))
            InitProperties()
        End Sub

        Public Overrides ReadOnly Property DataType As String
            Get
                Return "Box"
            End Get
        End Property
    End Class
End Namespace
