' Finds an object property named DiffuseColor or EmissiveColor on the material, takes the
' Expression reference inside it, and hands that to MaterialResolver along with the same registry.
' It returns Nothing when the property or its Expression is absent.
Imports UPK.Utils.Adapters.Objects.Properties

Namespace Adapters.Objects.Meshes.DiffuseMaterialResolvers
    Public Class ColorPropertyResolver
        Inherits ResolverBase

        Public Shared Function ResolveDiffuseTexture(
                 package As IPackageAdapter,
                 material As IObjectAdapter,
                 registry As MaterialRegistry
             ) As ResolvingResult
            Dim colorProperty = GetProperty(Of FObjectObjectPropertyAdapter)(material.ObjectProperties, {"DiffuseColor", "EmissiveColor"})

            If colorProperty IsNot Nothing Then
                Dim expression = GetProperty(Of FObjectReferencePropertyAdapter)(colorProperty.Value, "Expression")

                If expression IsNot Nothing Then
                    Return MaterialResolver.ResolveDiffuseTexture(package, expression.Value, registry)
                End If
            End If

            Return Nothing
        End Function
    End Class
End Namespace
