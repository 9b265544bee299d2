Namespace Packages.Objects.Meshes
    ''' <summary>
    ''' The code-behind is empty, and the view binds to the section.
    ''' </summary>
    Public Class MeshSectionView
    End Class
End Namespace
