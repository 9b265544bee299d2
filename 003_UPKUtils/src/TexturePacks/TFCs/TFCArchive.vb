' Represents one numbered TFC archive file that texture mips are appended to, with an in-memory
' record of what it holds. WriteMips appends a texture's mips and stores their bulk-data records
' under the key; GetMips later returns those records by matching dimensions; CanWrite keeps the
' file under a size cap, so the factory opens a new archive once it is full.
Namespace TexturePacks.TFCs

	Public Class TFCArchive
		Private ReadOnly _name As String
		Private ReadOnly _index As Integer
		Private ReadOnly _textures As New Dictionary(Of String, IEnumerable(Of TFCMipData))
		Private ReadOnly _filePath As String
		Private _fileSize As Long
		''' <summary>
		''' Byte cap shared by all archives; the strict comparison in CanWrite keeps each file's
		''' total below it.
		''' </summary>
		Private Shared _maxSize As Long = 2_048_000_000

		Public Sub New(name As String, index As Integer, outputDir As System.IO.DirectoryInfo)
			_name = name
			_index = index
			_filePath = System.IO.Path.Combine(outputDir.FullName, $"{name}_{index}{UConstants.TFCExtension}")
		End Sub

		Public ReadOnly Property Name As String
			Get
				Return _name
			End Get
		End Property

		Public ReadOnly Property Index As Integer
			Get
				Return _index
			End Get
		End Property

		Public Function Contains(key As String) As Boolean
			Return _textures.ContainsKey(key)
		End Function

		''' <summary>
		''' Example: with 2,047,000,000 bytes written, a 1,000,000-byte texture is refused because
		''' the sum equals the cap.
		''' </summary>
		Public Function CanWrite(size As Long) As Boolean
			Return _fileSize + size < _maxSize
		End Function

		''' <summary>
		''' Throws KeyNotFoundException for a key never written. Each requested mip is matched by
		''' width and height, so stored mips of the same size resolve to the first one.
		''' </summary>
		Public Function GetMips(key As String, mips As IEnumerable(Of Images.IMipmap)) As IEnumerable(Of TFCMipData)
			Dim cachedMips = New List(Of TFCMipData)
			Dim textureMips = _textures(key)

			For i As Integer = 0 To mips.Count() - 1
				Dim mip = mips(i)
				Dim matchingMip = textureMips.FirstOrDefault(Function(x) x.SizeX = mip.SizeX AndAlso x.SizeY = mip.SizeY)

				If matchingMip Is Nothing Then Throw New InvalidOperationException($"{key}: Mip {mip.SizeX}x{mip.SizeY} not found in previously registered mips")

				cachedMips.Add(matchingMip)
			Next

			Return cachedMips
		End Function

		Public Function WriteMips(key As String, mips As IEnumerable(Of ITFCDDSFileMip), profile As PackageProfiles.IPackageProfile) As IEnumerable(Of TFCMipData)
			Dim textureCache = New List(Of TFCMipData)

			Using file = New System.IO.FileStream(_filePath, System.IO.FileMode.Append)

				Using binWriter = New IO.Writers.UUncompressedBinaryWriter(file, IO.DataRange.FromSize(0, 0), profile.Id.Endianness)
					For Each mip In mips
						' The writer position before each mip becomes that mip's offset in its
						' storage record.
						Dim tfcOffset = binWriter.Position

						mip.WriteData(binWriter, profile)
						Dim storage = mip.GetStorage(tfcOffset, profile)
						Dim mipData = New TFCMipData(storage, mip.SizeX, mip.SizeY)

						textureCache.Add(mipData)
					Next

					_fileSize = binWriter.Position
				End Using
			End Using

			' Dictionary.Add throws on a repeated key, which is why RegisterMips checks Contains
			' before writing.
			_textures.Add(key, textureCache)

			Return textureCache
		End Function

	End Class

End Namespace
