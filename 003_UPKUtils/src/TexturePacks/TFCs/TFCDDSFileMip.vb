' Holds one mip level of a texture, ready to be written into a TFC archive. The constructor keeps
' the raw bytes and, when they are non-empty, asks the profile for a recompression method and
' builds a compressed chunk unless that method is None. WriteData and GetDataSizeOnDisk use the
' chunk when present and the raw bytes otherwise, and GetStorage builds the bulk-data record for
' the offset the data was written at.
Imports UPK.Utils.Compressions
Imports UPK.Utils.Core
Imports UPK.Utils.PackageProfiles

Namespace TexturePacks.TFCs

	Public Class TFCDDSFileMip
		Implements ITFCDDSFileMip

		Private ReadOnly _sizeX As UInt32
		Private ReadOnly _sizeY As UInt32
		Private ReadOnly _compressionFlag As CompressionFlag
		Private ReadOnly _isExternalFile As Boolean
		Private ReadOnly _compressedChunkStub As CompressedChunk
		Private ReadOnly _textureImageData As Byte()
		''' <summary>
		''' Byte count of the raw image; zero marks an empty mip, which IsEmpty and IsSubmip report.
		''' </summary>
		Private ReadOnly _textureImageDataSize As Integer

		Public Sub New(sizeX As UInt32, sizeY As UInt32, imageData As Byte(), compressionFlag As CompressionFlag, isExternalFile As Boolean, profile As IPackageProfile)
			If imageData Is Nothing Then Throw New ArgumentNullException(NameOf(imageData))

			_sizeX = sizeX
			_sizeY = sizeY
			_textureImageData = imageData
			_textureImageDataSize = imageData.Count

			' don't store anything if no data present
			If _textureImageDataSize <= 0 Then Exit Sub

			_isExternalFile = isExternalFile
			' The profile maps the incoming flag to the one actually used; this result, not the
			' argument, is what CompressionFlag exposes and GetStorage records.
			_compressionFlag = profile.GetRecompressionMethod(compressionFlag)

			If _compressionFlag = CompressionFlag.None Then Exit Sub

			' The chunk is built once here, so size queries and writing both reuse it.
			_compressedChunkStub = CompressedChunk.Create(_textureImageData, profile, _compressionFlag)
		End Sub

		Public ReadOnly Property SizeX As UInt32 Implements Images.IMipmap.SizeX
			Get
				Return _sizeX
			End Get
		End Property

		Public ReadOnly Property SizeY As UInt32 Implements Images.IMipmap.SizeY
			Get
				Return _sizeY
			End Get
		End Property

		Public ReadOnly Property StorageType As BulkDataStorageType Implements ITFCDDSFileMip.StorageType
			Get
				If _isExternalFile Then Return BulkDataStorageType.ExternalFile
				Return BulkDataStorageType.Local
			End Get
		End Property

		''' <summary>
		''' Gives the size WriteData puts on disk: the raw length without a chunk, the compressed
		''' size with one. TFCFactoryInstanceBase sums these values to choose an archive with room.
		''' </summary>
		Public Function GetDataSizeOnDisk(profile As IPackageProfile) As Long Implements ITFCDDSFileMip.GetDataSizeOnDisk
			If _compressedChunkStub Is Nothing Then
				Return _textureImageDataSize
			End If

			Return _compressedChunkStub.GetCompressedSize(profile)
		End Function

		Public ReadOnly Property IsEmpty As Boolean Implements ITFCDDSFileMip.IsEmpty
			Get
				Return _textureImageDataSize = 0
			End Get
		End Property

		Public ReadOnly Property CompressionFlag As CompressionFlag Implements ITFCDDSFileMip.CompressionFlag
			Get
				Return _compressionFlag
			End Get
		End Property

		Public ReadOnly Property IsExternalFile As Boolean Implements ITFCDDSFileMip.IsExternalFile
			Get
				Return _isExternalFile
			End Get
		End Property

		''' <summary>
		''' Same value as IsExternalFile.
		''' </summary>
		Public ReadOnly Property UsesTFC As Boolean Implements ITFCDDSFileMip.UsesTFC
			Get
				Return _isExternalFile
			End Get
		End Property

		''' <summary>
		''' A mip counts as a submip exactly when it has no data.
		''' </summary>
		Public ReadOnly Property IsSubmip As Boolean Implements ITFCDDSFileMip.IsSubmip
			Get
				Return IsEmpty
			End Get
		End Property

		Public ReadOnly Property UncompressedSize As Integer Implements ITFCDDSFileMip.UncompressedSize
			Get
				Return _textureImageDataSize
			End Get
		End Property

		Public Sub WriteData(writer As IO.Writers.IUBinaryWriter, profile As IPackageProfile) Implements ITFCDDSFileMip.WriteData
			If _compressedChunkStub Is Nothing Then
				writer.WriteBytes(_textureImageData)
				Exit Sub
			End If

			_compressedChunkStub.WriteData(writer, profile)
		End Sub

		Public Function GetStorage(tfcOffset As Long, profile As IPackageProfile) As FByteBulkData Implements ITFCDDSFileMip.GetStorage
			Dim bulkData As FByteBulkData = Nothing

			If _compressedChunkStub Is Nothing Then
				' An empty mip on the Xbox 360 platform gets a dedicated empty child storage; on
				' other platforms an empty mip becomes an ordinary record of size zero.
				If _textureImageDataSize = 0 AndAlso profile.Id.Platform = GameProfiles.Platforms.XBox360 Then
					bulkData = FByteBulkData.CreateEmptyXBox360ChildStorage(tfcOffset, profile)
				Else
					' Without compression, the on-disk and uncompressed sizes are both the raw
					' length.
					bulkData = FByteBulkData.Create(_compressionFlag, tfcOffset, _textureImageDataSize, _textureImageDataSize, True, False, profile)
				End If
			Else
				' CType narrows the Long sizes to Integer, so sizes beyond Integer range cannot be
				' represented in the record.
				bulkData = FByteBulkData.Create(_compressionFlag, tfcOffset, CType(_compressedChunkStub.GetCompressedSize(profile), Integer), CType(_compressedChunkStub.UncompressedSize, Integer), True, False, profile)
			End If

			Return bulkData
		End Function

	End Class

End Namespace
