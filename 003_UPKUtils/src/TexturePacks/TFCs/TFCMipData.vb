' Pairs a mip's width and height with the bulk-data record that locates it in a TFC archive;
' GetMips matches stored mips on these sizes.
Imports UPK.Utils.Core
Imports UPK.Utils.Images

Namespace TexturePacks.TFCs
	Public Class TFCMipData
		Implements IMipmap

		Public Sub New(data As FByteBulkData, sizeX As UInt32, sizeY As UInt32)
			Me.Data = data

			Me.SizeX = sizeX
			Me.SizeY = sizeY
		End Sub

		Public Property SizeX As UInt32 Implements IMipmap.SizeX
		Public Property SizeY As UInt32 Implements IMipmap.SizeY

		Public Property Data As FByteBulkData
	End Class

End Namespace
