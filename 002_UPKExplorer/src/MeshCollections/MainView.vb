' Declares the mesh collections main view as a plain user control with no behavior.
Imports System.Windows.Controls

Namespace MeshCollections
    Public Class MainView
        Inherits UserControl

    End Class
End Namespace
