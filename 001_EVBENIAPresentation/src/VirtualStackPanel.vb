''' <summary>
''' Virtualizing stack panel that owns two inherited attached properties: Orientation (set on an
''' ancestor, followed by OrientedVirtualStackPanel) and Stretching.
''' </summary>
Public Class VirtualStackPanel
    Inherits VirtualizingStackPanel

    ' Shadows the panel's own Orientation: this one is attached and inherited down the tree.
    Public Shared Shadows ReadOnly OrientationProperty As DependencyProperty =
        DependencyProperty.RegisterAttached("Orientation", GetType(Orientation), GetType(VirtualStackPanel),
                                            New FrameworkPropertyMetadata(Orientation.Vertical, FrameworkPropertyMetadataOptions.Inherits))

    Public Shared ReadOnly StretchingProperty As DependencyProperty =
        DependencyProperty.RegisterAttached("Stretching", GetType(Stretching), GetType(VirtualStackPanel),
                                            New FrameworkPropertyMetadata(Stretching.None, FrameworkPropertyMetadataOptions.Inherits))

    Public Shared Function GetOrientation(ByVal element As DependencyObject) As Orientation
        Return CType(element.GetValue(OrientationProperty), Orientation)
    End Function

    Public Shared Sub SetOrientation(ByVal element As DependencyObject, ByVal value As Orientation)
        element.SetValue(OrientationProperty, value)
    End Sub

    Public Shared Function GetStretching(ByVal element As DependencyObject) As Stretching
        Return CType(element.GetValue(StretchingProperty), Stretching)
    End Function

    Public Shared Sub SetStretching(ByVal element As DependencyObject, ByVal value As Stretching)
        element.SetValue(StretchingProperty, value)
    End Sub
End Class
