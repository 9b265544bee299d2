' Carries the old and new material reference values of a material swap. MeshSectionViewModel
' matches these against its section's current material index.
Namespace Packages.Objects.Meshes
    Public Class MaterialUpdatedEventArgs
        Inherits EventArgs

        Public Sub New(oldRef As Integer, newRef As Integer)
            _OldRef = oldRef
            _NewRef = newRef
        End Sub

        Public ReadOnly Property OldRef As Integer

        Public ReadOnly Property NewRef As Integer
    End Class
End Namespace
