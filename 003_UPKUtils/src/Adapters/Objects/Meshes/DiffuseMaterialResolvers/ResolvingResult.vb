' Immutable pair of a reference's type and the texture found for it, passed between the resolvers
' and ranked by MaterialResolver.
Imports UPK.Utils.Adapters
Imports UPK.Utils.Adapters.Objects.Textures

Namespace Adapters.Objects.Meshes.DiffuseMaterialResolvers
	Public Class ResolvingResult

		Public Sub New(referenceType As ReferenceType, texture As ITexture2DAdapter)
			_ReferenceType = referenceType
			_Texture = texture
		End Sub

		''' <summary>
		''' Same value that MaterialResolver returns when nothing resolves: type None and no
		''' texture.
		''' </summary>
		Public Shared Function Null() As ResolvingResult
			Return New ResolvingResult(ReferenceType.None, Nothing)
		End Function

		Private _ReferenceType As ReferenceType

		Public ReadOnly Property ReferenceType As ReferenceType
			Get
				Return _ReferenceType
			End Get
		End Property

		Private _Texture As ITexture2DAdapter

		Public ReadOnly Property Texture As ITexture2DAdapter
			Get
				Return _Texture
			End Get
		End Property

	End Class
End Namespace
