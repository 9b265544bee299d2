' Archive name, index and mip records returned by RegisterMips.
Namespace TexturePacks.TFCs
	Public Class TFCRegisterResult
		Public Property Name As String
		Public Property Index As Integer
		Public Property Mips As IEnumerable(Of TFCMipData)
	End Class

End Namespace
