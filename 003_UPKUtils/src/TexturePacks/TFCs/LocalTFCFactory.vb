' Factory for LocalMips archives that rejects any key already written, so registering the same
' local texture twice raises an error.
Namespace TexturePacks.TFCs

	Public Class LocalTFCFactory
		Inherits TFCFactoryInstanceBase

		Protected Overrides ReadOnly Property TFCName As String
			Get
				Return "LocalMips"
			End Get
		End Property

		Protected Overrides Function UpdateArchiveMips(archive As TFCArchive, key As String, mips As IEnumerable(Of UPK.Utils.Images.IMipmap)) As IEnumerable(Of TFCMipData)

			Throw New InvalidOperationException($"local mipmaps for {key} are already registerd")

		End Function
	End Class

End Namespace
