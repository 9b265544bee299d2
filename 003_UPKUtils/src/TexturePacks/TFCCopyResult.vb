' Carries the TFC files copied and the index shift from TFCManager.CopyTFCs.
Namespace TexturePacks
	Public Class TFCCopyResult
		Public Property CopiedTFCs As IEnumerable(Of System.IO.FileInfo)
		Public Property ShiftOffset As Integer
	End Class
End Namespace
