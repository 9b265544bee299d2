''' <summary>
''' Virtualizing stack panel that stacks in the direction given by the attached
''' VirtualStackPanel.Orientation it inherits from its ancestors (Vertical by default).
''' </summary>
Public Class OrientedVirtualStackPanel
    Inherits VirtualizingStackPanel

    Public Sub New()
        SetBinding(VirtualizingStackPanel.OrientationProperty,
                   New Binding() With {.Path = New PropertyPath(VirtualStackPanel.OrientationProperty), .RelativeSource = RelativeSource.Self})
    End Sub
End Class
