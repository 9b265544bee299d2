Imports UPK.Utils.Adapters.Objects.Properties

Namespace Adapters.Objects.Meshes.DiffuseMaterialResolvers
    Public Class InputPropertyResolver
        Inherits ResolverBase

        ''' <summary>
        ''' Follows the Expression reference of the Input object property. Returns Nothing when
        ''' either one is absent.
        ''' </summary>
        Public Shared Function ResolveDiffuseTexture(
                 package As IPackageAdapter,
                 material As IObjectAdapter,
                 registry As MaterialRegistry
             ) As ResolvingResult
            ' The material's own properties are searched for Input as an object-valued property,
            ' and the checks below treat a Nothing result as absent.
            Dim inputProperty = GetProperty(Of FObjectObjectPropertyAdapter)(material.ObjectProperties, "Input")

            If inputProperty IsNot Nothing Then
                ' Input's Value is a nested property collection, which is searched for Expression
                ' as a reference property.
                Dim expression = GetProperty(Of FObjectReferencePropertyAdapter)(inputProperty.Value, "Expression")

                If expression IsNot Nothing Then
                    ' The referenced expression object goes back to the general material resolver
                    ' with the same package and registry, so that resolution decides the result.
                    Return MaterialResolver.ResolveDiffuseTexture(package, expression.Value, registry)
                End If
            End If

            Return Nothing
        End Function
    End Class
End Namespace
