Namespace Ressources.Styles
''' <summary>
''' Picks SingleMaterialTemplate when the items control that hosts the content (e.g. the
''' materials TabControl) has at most one item, MultipleMaterialsTemplate otherwise.
''' </summary>
Public Class EnumValueTemplateSelector
    Inherits DataTemplateSelector

    Public Property MultipleMaterialsTemplate As DataTemplate
    Public Property SingleMaterialTemplate As DataTemplate

    Public Overrides Function SelectTemplate(ByVal item As Object, ByVal container As DependencyObject) As DataTemplate
        Dim parent = container
        While parent IsNot Nothing AndAlso Not TypeOf parent Is ItemsControl
            parent = VisualTreeHelper.GetParent(parent)
        End While

        Dim host = TryCast(parent, ItemsControl)
        If host IsNot Nothing AndAlso host.Items.Count <= 1 Then Return SingleMaterialTemplate

        Return MultipleMaterialsTemplate
    End Function
End Class
End Namespace
