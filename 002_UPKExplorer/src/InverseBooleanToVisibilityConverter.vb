''' <summary>
''' The reverse of BooleanToVisibilityConverter: True gives Collapsed and False gives Visible.
''' </summary>
Public Class InverseBooleanToVisibilityConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Return If(CBool(value), Visibility.Collapsed, Visibility.Visible)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Not Visibility.Visible.Equals(value)
    End Function
End Class
