' Declares an empty TFCArchiveReader class in the TFCs namespace.
Namespace TexturePacks.TFCs
	Public Class TFCArchiveReader

	End Class

End Namespace
