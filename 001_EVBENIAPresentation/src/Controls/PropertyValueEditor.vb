Namespace Controls
''' <summary>
''' Shows the value editor of the property view model in its DataContext (its Content), with the
''' DataTemplate that matches the editor's type.
''' </summary>
Public Class PropertyValueEditor
    Inherits ContentControl

    Public Sub New()
        SetBinding(ContentProperty, New Binding("Content"))
    End Sub
End Class
End Namespace
