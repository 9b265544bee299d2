' Follows a material's single Materials object reference back through MaterialResolver and keeps
' the outcome only when it is an export carrying a texture.
Imports UPK.Utils.Adapters

Namespace Adapters.Objects.Meshes.DiffuseMaterialResolvers
	Public Class MaterialsPropertyResolver
		Inherits ResolverBase

		Public Shared Function ResolveDiffuseTexture(package As IPackageAdapter, material As IObjectAdapter, registry As MaterialRegistry) As ResolvingResult
			Dim materialsProperty = GetProperty(Of Properties.FObjectReferencePropertyAdapter)(material.ObjectProperties, "Materials")

			If materialsProperty IsNot Nothing Then
				Dim result = MaterialResolver.ResolveDiffuseTexture(package, materialsProperty.Value, registry)

				If result IsNot Nothing Then
					If result.ReferenceType = ReferenceType.Export AndAlso
						result.Texture IsNot Nothing Then
						Return result
					End If

				End If
			End If

			' Returning Nothing keeps weaker nested results out of the caller's list entirely.
			Return Nothing
		End Function

	End Class
End Namespace
