' Follows the caller-named object property to its Expression reference and resolves that through
' MaterialResolver, passing the registry on unchanged. A missing property or a missing Expression
' returns Nothing instead of throwing, so callers can try other property names.
Imports UPK.Utils.Adapters.Objects.Properties

Namespace Adapters.Objects.Meshes.DiffuseMaterialResolvers
    Public Class ConditionPropertyResolver
        Inherits ResolverBase

        Public Shared Function ResolveDiffuseTexture(
                 package As IPackageAdapter,
                 material As IObjectAdapter,
                 propertyName As String,
                 registry As MaterialRegistry
             ) As ResolvingResult
            Dim conditionProperty = GetProperty(Of FObjectObjectPropertyAdapter)(material.ObjectProperties, propertyName)

            If conditionProperty IsNot Nothing Then
                Dim expression = GetProperty(Of FObjectReferencePropertyAdapter)(conditionProperty.Value, "Expression")

                If expression IsNot Nothing Then
                    Return MaterialResolver.ResolveDiffuseTexture(package, expression.Value, registry)
                End If
            End If

            Return Nothing
        End Function
    End Class
End Namespace
