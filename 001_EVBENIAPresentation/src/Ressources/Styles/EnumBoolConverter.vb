Namespace Ressources.Styles
''' <summary>
''' Compares an enum value with the enum value given as parameter: True when they are equal, and
''' back to the parameter when True. With a ConverterBoolType parameter it yields a template for
''' a ContentTemplate binding instead.
''' </summary>
Public Class EnumBoolConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' TrueUseElseDeaultTemplate: no explicit template either way, so the ContentTemplateSelector
        ' (or the default template) decides.
        If TypeOf parameter Is ConverterBoolType Then Return Nothing

        Return value IsNot Nothing AndAlso value.Equals(parameter)
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        If TypeOf value Is Boolean AndAlso CBool(value) Then Return parameter

        Return Binding.DoNothing
    End Function
End Class
End Namespace
