Imports UPK.Utils.Adapters

Namespace Adapters.Objects.Meshes.DiffuseMaterialResolvers
	Public Class TexturePropertyResolver
		Inherits ResolverBase

		''' <summary>
		''' Yields GetTexture's result only when a "Texture" reference exists and GetIsTexture
		''' accepts its value.
		''' </summary>
		Public Shared Function ResolveDiffuseTexture(package As IPackageAdapter, material As IObjectAdapter) As ResolvingResult
			' Reads a single direct "Texture" reference.
			Dim texture = GetProperty(Of Properties.FObjectReferencePropertyAdapter)(material.ObjectProperties, "Texture")

			If texture IsNot Nothing Then
				If GetIsTexture(package, texture.Value) Then
					Return GetTexture(package, texture.Value)
				End If
			End If

			' Reached both when the property is absent and when it points at a non-texture.
			Return Nothing
		End Function

	End Class
End Namespace
