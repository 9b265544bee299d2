' Follows a material's Parent reference through MaterialResolver, passing along the caller's
' registry.
Imports UPK.Utils.Adapters

Namespace Adapters.Objects.Meshes.DiffuseMaterialResolvers
	Public Class ParentPropertyResolver
		Inherits ResolverBase

		Public Shared Function ResolveDiffuseTexture(package As IPackageAdapter, material As IObjectAdapter, registry As MaterialRegistry) As ResolvingResult
			Dim parent = GetProperty(Of Properties.FObjectReferencePropertyAdapter)(material.ObjectProperties, "Parent")

			If parent IsNot Nothing Then
				' Unlike the Materials resolver, this returns the parent's result unfiltered, even
				' without a texture, and leaves the ranking to the caller.
				Return MaterialResolver.ResolveDiffuseTexture(package, parent.Value, registry)
			End If

			Return Nothing
		End Function

	End Class
End Namespace
