Imports UPK.Utils.Core

Namespace Packages.Objects.ValueEditors.Structures
    ''' <summary>
    ''' One quaternion row per matrix plane; each row saves into its own FQuat.
    ''' </summary>
    Public Class MatrixViewModel
        Inherits EditableObjectDataCollectionViewModelBase

        Public Sub New(value As FMatrix)
            ' Rows are added X, Y, Z, W, and the numbers 0 to 3 follow that order, with 4 passed
            ' to every row.
            _properties.Add(New IndexedEditableValueViewModel("X", 0, 4, New QuatViewModel(value.X), True))
            _properties.Add(New IndexedEditableValueViewModel("Y", 1, 4, New QuatViewModel(value.Y), True))
            _properties.Add(New IndexedEditableValueViewModel("Z", 2, 4, New QuatViewModel(value.Z), True))
            _properties.Add(New IndexedEditableValueViewModel("W", 3, 4, New QuatViewModel(value.W), True))
            ' Runs once, after all four rows are in _properties.
            InitProperties()
        End Sub

        Public Overrides ReadOnly Property DataType As String
            Get
                Return "Matrix"
            End Get
        End Property
    End Class
End Namespace
