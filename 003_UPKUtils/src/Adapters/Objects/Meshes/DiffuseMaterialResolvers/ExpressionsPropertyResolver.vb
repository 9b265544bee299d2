' Resolves each entry of the material's Expressions array in order through MaterialResolver and
' returns the first usable result. It returns Nothing when the array is absent or no entry
' resolves.
Imports UPK.Utils.Adapters.Objects.Properties
Imports UPK.Utils.Adapters.Objects.Properties.Arrays

Namespace Adapters.Objects.Meshes.DiffuseMaterialResolvers
    Public Class ExpressionsPropertyResolver
        Inherits ResolverBase

        Public Shared Function ResolveDiffuseTexture(
                 package As IPackageAdapter,
                 material As IObjectAdapter,
                 registry As MaterialRegistry
             ) As ResolvingResult
            Dim expressions = GetProperty(Of FObjectArrayPropertyAdapterBase(Of ObjectReference))(material.ObjectProperties, "Expressions")

            If expressions IsNot Nothing Then
                For Each item In expressions.Items
                    Dim result = MaterialResolver.ResolveDiffuseTexture(package, item.Adapter, registry)

                    ' Results that point to an import or carry no texture are skipped, so later
                    ' expressions still get a chance; only an export with a texture ends the
                    ' search.
                    If result IsNot Nothing AndAlso result.ReferenceType = ReferenceType.Export AndAlso result.Texture IsNot Nothing Then
                        Return result
                    End If
                Next item
            End If

            Return Nothing
        End Function
    End Class
End Namespace
