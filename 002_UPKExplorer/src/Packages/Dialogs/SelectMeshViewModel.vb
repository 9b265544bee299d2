' Offers the given geometry nodes for picking, starting with the first. OpenCommandCanExecute is
' true only while a node is selected, so an empty list keeps it false.
Imports EVBENIA.Presentation.Dialogs
Imports UPK.Utils.FBX.Objects

Namespace Packages.Dialogs
    Public Class SelectMeshViewModel
        Inherits CancellableDialogViewModelBase

        Private _selectedMesh As IGeometryNode

        Public Sub New(fbxMeshes As IEnumerable(Of IGeometryNode))
            Meshes = fbxMeshes
            SelectedMesh = fbxMeshes.FirstOrDefault()
        End Sub

        Public Property SelectedMesh As IGeometryNode
            Get
                Return _selectedMesh
            End Get
            Set(value As IGeometryNode)
                ' Comparison is by reference, so a different node that compares equal still counts
                ' as a change.
                If Not ReferenceEquals(value, _selectedMesh) Then
                    _selectedMesh = value
                    OnPropertyChanged(NameOf(SelectedMesh))
                End If
            End Set
        End Property


        Public ReadOnly Property Meshes As IEnumerable(Of IGeometryNode)

        Protected Overrides Function OpenCommandCanExecute() As Boolean
            Return _selectedMesh IsNot Nothing
        End Function
    End Class
End Namespace
