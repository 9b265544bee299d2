Namespace Ressources.Styles
''' <summary>
''' Converter parameter telling EnumBoolConverter how to turn a Boolean into a template.
''' </summary>
Public Enum ConverterBoolType
    ''' <summary>
    ''' No explicit template is given (Nothing), so the control's ContentTemplateSelector, or else
    ''' its default template, picks one. (The spelling is the one the XAML uses.)
    ''' </summary>
    TrueUseElseDeaultTemplate
End Enum
End Namespace
