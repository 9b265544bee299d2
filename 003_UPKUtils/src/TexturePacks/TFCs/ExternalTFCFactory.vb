Imports UPK.Utils.Images

Namespace TexturePacks.TFCs

	Public Class ExternalTFCFactory
		Inherits TFCFactoryInstanceBase

		Protected Overrides ReadOnly Property TFCName As String
			Get
				' Becomes the file name prefix, giving archives named Texture2D_{index} plus the
				' TFC extension.
				Return "Texture2D"
			End Get
		End Property

		''' <summary>
		''' A key already written is not written again: the earlier entries are returned, matched to
		''' the requested mips by width and height.
		''' </summary>
		Protected Overrides Function UpdateArchiveMips(archive As TFCArchive, key As String, mips As IEnumerable(Of IMipmap)) As IEnumerable(Of TFCMipData)
			' if using external tfcs (which typically means source textures)
			' these textures can be solely referenced by other packages of the same generation
			' therefore getting the mip-maps directly and not writing them again

			Return archive.GetMips(key, mips)
		End Function

	End Class

End Namespace
