' Small replacement for SkiaSharp.Views.WPF, which no registry serves; members = only those the project calls.
' The project only places an empty <skia:SKElement/> in XAML, so this is a plain empty element.
Namespace SkiaSharp.Views.WPF
    Public Class SKElement
        Inherits System.Windows.FrameworkElement
    End Class
End Namespace
