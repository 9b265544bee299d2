' Chooses a diffuse texture from a material's TextureParameterValues array. It tries
' parameter-name patterns in priority order, then reads the chosen item's ParameterValue reference
' and turns it into a result through the base helpers.
Imports UPK.Utils.Adapters

Namespace Adapters.Objects.Meshes.DiffuseMaterialResolvers
	Public Class TextureParameterValuesPropertyResolver
		Inherits ResolverBase

		Public Shared Function ResolveDiffuseTexture(package As IPackageAdapter, material As IObjectAdapter) As ResolvingResult
			Dim textureParameterValues = GetProperty(Of Properties.FObjectArrayPropertyAdapterBase(Of Properties.Arrays.ObjectItem))(material.ObjectProperties, "TextureParameterValues")

			If textureParameterValues IsNot Nothing Then

				' Each pattern scans the whole list before the next one is tried, so pattern order
				' outranks list order. For example, with Detail_Color listed before Base_Diffuse,
				' this first pass picks Base_Diffuse.
				Dim textureParameterValue = textureParameterValues.Items.FirstOrDefault(Function(x) GetPropertyNameValue(x, "ParameterName").ToLower.EndsWith("_diffuse"))

				If textureParameterValue Is Nothing Then
					textureParameterValue = textureParameterValues.Items.FirstOrDefault(Function(x) GetPropertyNameValue(x, "ParameterName").ToLower.StartsWith("d_diffuse"))
				End If

				If textureParameterValue Is Nothing Then
					textureParameterValue = textureParameterValues.Items.FirstOrDefault(Function(x) GetPropertyNameValue(x, "ParameterName").ToLower.StartsWith("diffuse"))
				End If

				If textureParameterValue Is Nothing Then
					textureParameterValue = textureParameterValues.Items.FirstOrDefault(Function(x) GetPropertyNameValue(x, "ParameterName").ToLower.EndsWith("_texture"))
				End If

				If textureParameterValue Is Nothing Then
					' The color and colour passes match anywhere in the name, so they run last as
					' the loosest tests.
					textureParameterValue = textureParameterValues.Items.FirstOrDefault(Function(x) GetPropertyNameValue(x, "ParameterName").ToLower.Contains("color"))
				End If

				If textureParameterValue Is Nothing Then
					textureParameterValue = textureParameterValues.Items.FirstOrDefault(Function(x) GetPropertyNameValue(x, "ParameterName").ToLower.Contains("colour"))
				End If

				' Once a parameter is chosen, no other is tried. A missing ParameterValue or a
				' non-texture export makes the method return Nothing.
				If textureParameterValue IsNot Nothing Then
					Dim parameterValue = GetProperty(Of Properties.FObjectReferencePropertyAdapter)(textureParameterValue.Properties, "ParameterValue")

					If parameterValue IsNot Nothing Then
						If GetIsTexture(package, parameterValue.Value) Then

							Return GetTexture(package, parameterValue.Value)
						End If
					End If
				End If
			End If

			Return Nothing
		End Function

	End Class
End Namespace
