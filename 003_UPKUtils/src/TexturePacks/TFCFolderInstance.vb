' Groups texture entries that share one TFC folder and copies their TFC files into a game install,
' then shifts the entries' TFC indices to match where the files landed.
Namespace TexturePacks
	Public Class TFCFolderInstance
		Private _sourcePath As String
		Private _tfcPath As String
		Private _textureEntries As New List(Of FTextureEntry)

		Public Sub New(sourcePath As String, tfcPath As String)
			_sourcePath = sourcePath
			_tfcPath = tfcPath
		End Sub

		Public Sub AddTextureEntry(entry As FTextureEntry)
			_textureEntries.Add(entry)
		End Sub
		Public Function CopyTFCs(gamePath As String) As IEnumerable(Of System.IO.FileInfo)
			Dim tfcPath = System.IO.Path.Combine(gamePath, _tfcPath)
			Dim result = TFCManager.CopyTFCs(_textureEntries, _sourcePath, tfcPath)
			' An offset of 0 means the files kept their original indices, so the entries need no
			' change.
			If result.ShiftOffset > 0 Then
				_textureEntries.ForEach(Sub(x) x.ShiftTFCIndex(result.ShiftOffset))
			End If

			Return result.CopiedTFCs
		End Function

	End Class
End Namespace
