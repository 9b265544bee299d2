' Resolves a material reference to the texture that best serves as its diffuse map. The referenced
' export goes through a fixed sequence of property resolvers. Some of them call back into this
' method for Parent, Materials and input references, so the search walks a graph of materials that
' all share one registry. Each non-null result is collected, and the best one is chosen by rank.
' ResolverBase supplies the property lookup and texture helpers that the resolvers use.
Imports UPK.Utils.Adapters
Imports UPK.Utils.Adapters.Objects.Textures

Namespace Adapters.Objects.Meshes.DiffuseMaterialResolvers

	Public Class MaterialResolver
		Inherits ResolverBase

		''' <summary>
		''' A reference is processed only if TryRegister accepts it. Recursive calls share the same
		''' registry, so a refused reference ends that branch of the walk with a None result.
		''' </summary>
		Public Shared Function ResolveDiffuseTexture(package As IPackageAdapter, materialReference As IObjectReferenceAdapter, registry As MaterialRegistry) As ResolvingResult
			Dim singleResult As ResolvingResult = Nothing
			Dim resultItems = New List(Of ResolvingResult)
			Dim refType = ReferenceType.None

			If materialReference IsNot Nothing AndAlso registry.TryRegister(materialReference) Then
				refType = materialReference.ReferenceType

				' Only exports are opened. An Import reference falls through and yields its type
				' with no texture.
				If materialReference.ReferenceType = ReferenceType.Export Then
					Dim material = package.GetObject(materialReference.Index)

					If material IsNot Nothing Then

						' The order of these calls sets priority: the ranking below takes the
						' first matching item, so an earlier resolver wins within a rank.
						singleResult = ReferencedTexturesPropertyResolver.ResolveDiffuseTexture(package, material)

						If singleResult IsNot Nothing Then
							resultItems.Add(singleResult)
						End If

						singleResult = TextureParameterValuesPropertyResolver.ResolveDiffuseTexture(package, material)

						If singleResult IsNot Nothing Then
							resultItems.Add(singleResult)
						End If

						singleResult = TextureSetParameterValuesPropertyResolver.ResolveDiffuseTexture(package, material)

						If singleResult IsNot Nothing Then
							resultItems.Add(singleResult)
						End If

						singleResult = TexturePropertyResolver.ResolveDiffuseTexture(package, material)

						If singleResult IsNot Nothing Then
							resultItems.Add(singleResult)
						End If


						singleResult = ColorPropertyResolver.ResolveDiffuseTexture(package, material, registry)

						If singleResult IsNot Nothing Then
							resultItems.Add(singleResult)
						End If

#Region "Inputs"

						' Both A and B are tried, and A is added first, so A wins when both rank
						' equally.
						singleResult = ConditionPropertyResolver.ResolveDiffuseTexture(package, material, "A", registry)

						If singleResult IsNot Nothing Then
							resultItems.Add(singleResult)
						End If

						singleResult = ConditionPropertyResolver.ResolveDiffuseTexture(package, material, "B", registry)

						If singleResult IsNot Nothing Then
							resultItems.Add(singleResult)
						End If

						singleResult = InputBanksPropertyResolver.ResolveDiffuseTexture(package, material, registry)

						If singleResult IsNot Nothing Then
							resultItems.Add(singleResult)
						End If

						singleResult = InputPropertyResolver.ResolveDiffuseTexture(package, material, registry)

						If singleResult IsNot Nothing Then
							resultItems.Add(singleResult)
						End If

						singleResult = ExpressionsPropertyResolver.ResolveDiffuseTexture(package, material, registry)

						If singleResult IsNot Nothing Then
							resultItems.Add(singleResult)
						End If

#End Region

						singleResult = MaterialsPropertyResolver.ResolveDiffuseTexture(package, material, registry)

						If singleResult IsNot Nothing Then
							resultItems.Add(singleResult)
						End If

						singleResult = ParentPropertyResolver.ResolveDiffuseTexture(package, material, registry)

						If singleResult IsNot Nothing Then
							resultItems.Add(singleResult)
						End If

						' A result with a Texture beats one without; within each group an Export
						' result beats every Import result.
						If resultItems.Any(Function(x) (x.ReferenceType = ReferenceType.Export AndAlso x.Texture IsNot Nothing)) Then
							Return resultItems.FirstOrDefault(Function(x) (x.ReferenceType = ReferenceType.Export AndAlso x.Texture IsNot Nothing))
						ElseIf resultItems.Any(Function(x) (x.Texture IsNot Nothing)) Then
							' Every texture-bearing item here is non-Export. For example, the list
							' Import with texture from TextureParameterValues plus Export without
							' texture from Parent lands here and returns the Import result.
							Return resultItems.FirstOrDefault(Function(x) (x.ReferenceType = ReferenceType.Import AndAlso x.Texture IsNot Nothing))
						ElseIf resultItems.Any(Function(x) (x.ReferenceType = ReferenceType.Export)) Then
							' Reached only when no item has a texture, in which case an Export
							' result still beats an Import one.
							Return resultItems.FirstOrDefault(Function(x) (x.ReferenceType = ReferenceType.Export))
						End If

						If resultItems.Any(Function(x) (x.ReferenceType = ReferenceType.Import)) Then
							Return resultItems.FirstOrDefault(Function(x) (x.ReferenceType = ReferenceType.Import))
						ElseIf resultItems.Any Then
							' The remaining items are neither Export nor Import, such as the None
							' result of a refused recursive reference.
							Return resultItems.FirstOrDefault
						End If
					End If
				End If
			End If

			' Reached for a null or refused reference, a non-Export reference, a missing export,
			' or an empty item list. In the first two cases refType stays None.
			Return New ResolvingResult(refType, Nothing)
		End Function

	End Class

End Namespace
