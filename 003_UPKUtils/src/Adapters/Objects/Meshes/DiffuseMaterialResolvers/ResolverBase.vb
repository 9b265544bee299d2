' Stateless shared helpers for the diffuse resolvers. They look up typed properties by name, read
' name-valued properties of array items, and turn an object reference into a ResolvingResult.
Imports UPK.Utils.Adapters
Imports UPK.Utils.Adapters.Objects.Properties.Arrays
Imports UPK.Utils.Adapters.Objects.Properties
Imports UPK.Utils.Adapters.Objects.Textures

Namespace Adapters.Objects.Meshes.DiffuseMaterialResolvers
	Public MustInherit Class ResolverBase

		''' <summary>
		''' Answers False only for an export that loads with a class name other than Texture2D.
		''' Non-export references, and exports whose object or ExportObject is missing, all count as
		''' textures.
		''' </summary>
		Protected Shared Function GetIsTexture(package As IPackageAdapter, ref As IObjectReferenceAdapter) As Boolean
			If ref.ReferenceType = ReferenceType.Export Then
				Dim objectExportAdapter = package.GetObject(ref.Index)?.ExportObject

				If objectExportAdapter Is Nothing Then
					Return True
				End If

				If objectExportAdapter.ClassName = UConstants.Texture2D Then
					Return True
				End If
			Else
				Return True
			End If

			Return False
		End Function

		''' <summary>
		''' Only exports are looked up in the package. Any other reference yields a result carrying
		''' its type and no texture, which MaterialResolver ranks below texture-bearing results.
		''' </summary>
		Protected Shared Function GetTexture(package As IPackageAdapter, ref As IObjectReferenceAdapter) As ResolvingResult
			Dim result As ITexture2DAdapter = Nothing

			If ref.ReferenceType = ReferenceType.Export Then
				result = package.GetTexture(ref.Index)
			End If

			Return New ResolvingResult(ref.ReferenceType, result)
		End Function

		''' <summary>
		''' Answers False when the item has no name property by that name; otherwise it tests the
		''' property's text for an exact entry in values.
		''' </summary>
		Protected Shared Function GetHasNamePropertyValue(item As ObjectItem, propertyName As String, values As IEnumerable(Of String)) As Boolean
			Dim categoryProperty = GetProperty(Of FObjectNamePropertyAdapter)(item.Properties, propertyName)

			If categoryProperty Is Nothing Then
				Return False
			End If

			Return values.Contains(categoryProperty.ValueString)
		End Function

		''' <summary>
		''' A missing property gives String.Empty, so callers can lower-case the result and match on
		''' it without a null check.
		''' </summary>
		Protected Shared Function GetPropertyNameValue(item As ObjectItem, propertyName As String) As String
			Dim categoryProperty = GetProperty(Of FObjectNamePropertyAdapter)(item.Properties, propertyName)

			If categoryProperty Is Nothing Then
				Return String.Empty
			End If

			Return categoryProperty.ValueString
		End Function

#Region "GetProperty"

		''' <summary>
		''' Each overload filters by adapter type before name, so a property with the right name but
		''' another type is skipped. The first match wins, and Nothing means there was no match.
		''' </summary>
		Protected Shared Function GetProperty(Of TProperty As FObjectPropertyAdapterBase)(properties As ObjectPropertyCollection, propertyName As String) As TProperty
			Return GetProperty(Of TProperty)(properties.Values, propertyName)
		End Function

		Protected Shared Function GetProperty(Of TProperty As FObjectPropertyAdapterBase)(properties As ObjectPropertyCollection, propertyNames As IEnumerable(Of String)) As TProperty
			Return GetProperty(Of TProperty)(properties.Values, propertyNames)
		End Function

		Protected Shared Function GetProperty(Of TProperty As FObjectPropertyAdapterBase)(properties As IEnumerable(Of FObjectPropertyAdapterBase), propertyName As String) As TProperty
			Return properties.OfType(Of TProperty).FirstOrDefault(Function(x) x.Name = propertyName)
		End Function

		''' <summary>
		''' Matches any of the given names, but which one wins follows the order of the property
		''' collection, not the order of propertyNames.
		''' </summary>
		Protected Shared Function GetProperty(Of TProperty As FObjectPropertyAdapterBase)(properties As IEnumerable(Of FObjectPropertyAdapterBase), propertyNames As IEnumerable(Of String)) As TProperty
			Return properties.OfType(Of TProperty).FirstOrDefault(Function(x) propertyNames.Contains(x.Name))
		End Function

#End Region

	End Class

End Namespace
