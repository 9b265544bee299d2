Imports System.Windows.Controls

Namespace TexturePacks
    Public Partial Class MainView
        Inherits UserControl

    End Class
End Namespace
