Imports UPK.Utils.Adapters

Namespace Adapters.Objects.Meshes.DiffuseMaterialResolvers
	Public Class TextureSetParameterValuesPropertyResolver
		Inherits ResolverBase

		''' <summary>
		''' Walks a chain of links: the TextureSetParameterValues array, the item named
		''' "TextureSet", its ParameterValue reference, the object that reference indexes, that
		''' object's Intermediates array, and finally the first array entry; a missing link at any
		''' step yields Nothing.
		''' </summary>
		Public Shared Function ResolveDiffuseTexture(package As IPackageAdapter, material As IObjectAdapter) As ResolvingResult
			Dim textureSetParameterValues = GetProperty(Of Properties.FObjectArrayPropertyAdapterBase(Of Properties.Arrays.ObjectItem))(material.ObjectProperties, "TextureSetParameterValues")

			If textureSetParameterValues IsNot Nothing Then

				' ParameterName must equal "TextureSet" exactly, with case significant.
				Dim textureSetParameterValue = textureSetParameterValues.Items.FirstOrDefault(Function(x) GetHasNamePropertyValue(x, "ParameterName", {"TextureSet"}))

				' Only the first item with that name is examined; later ones are never consulted.
				If textureSetParameterValue IsNot Nothing Then
					Dim parameterValue = GetProperty(Of Properties.FObjectReferencePropertyAdapter)(textureSetParameterValue.Properties, "ParameterValue")

					If parameterValue IsNot Nothing Then
						' The texture-set object is fetched by the reference's Index and is not
						' itself type-checked with GetIsTexture.
						Dim textureSet = package.GetObject(parameterValue.Value.Index)

						If textureSet IsNot Nothing Then
							' Only the first Intermediates entry is used as the diffuse texture.
							' An empty list, or a first entry that is not a texture, gives
							' Nothing.
							Dim intermediates = textureSet.ObjectProperties.OfType(Of Properties.FObjectArrayPropertyAdapterBase(Of Properties.Arrays.ObjectReference)).FirstOrDefault(Function(x) x.Name = "Intermediates")

							' OfType filters by array type before the name test, so an
							' "Intermediates" property of another type is not found.
							If intermediates IsNot Nothing Then
								Dim intermediate = intermediates.Items.FirstOrDefault

								If intermediate IsNot Nothing Then
									If GetIsTexture(package, intermediate.Adapter) Then
										Return GetTexture(package, intermediate.Adapter)
									End If
								End If
							End If
						End If
					End If
				End If
			End If

			Return Nothing
		End Function

	End Class
End Namespace
