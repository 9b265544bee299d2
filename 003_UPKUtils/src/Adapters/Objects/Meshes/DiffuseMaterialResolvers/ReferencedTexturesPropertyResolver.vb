' Picks a diffuse texture from a material's ReferencedTextures list by reference-name suffix.
Imports UPK.Utils.Adapters

Namespace Adapters.Objects.Meshes.DiffuseMaterialResolvers
	Public Class ReferencedTexturesPropertyResolver
		Inherits ResolverBase

		''' <summary>
		''' Each suffix is matched against the lower-cased reference name, so Rock_D becomes rock_d
		''' and matches _d.
		''' </summary>
		Private Shared Property diffuseSuffixed As IEnumerable(Of String) = New String() {
			"_diffuse",
			"_d"
		}

		Public Shared Function ResolveDiffuseTexture(package As IPackageAdapter, material As IObjectAdapter) As ResolvingResult
			Dim referencedTextures = GetProperty(Of Properties.FObjectArrayPropertyAdapterBase(Of Properties.Arrays.ObjectReference))(material.ObjectProperties, "ReferencedTextures")

			If referencedTextures IsNot Nothing Then
				Dim textureRef = referencedTextures.Items.FirstOrDefault(Function(x) diffuseSuffixed.Any(Function(y) x.Adapter.ReferenceName.ToLower.EndsWith(y)))
				' Only the first name match is checked. If it is not a texture, the method returns
				' Nothing without trying later matches.
				If textureRef IsNot Nothing AndAlso GetIsTexture(package, textureRef.Adapter) Then
					Return GetTexture(package, textureRef.Adapter)
				End If
			End If

			Return Nothing
		End Function

	End Class
End Namespace
