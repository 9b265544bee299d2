' Holds one imported mip level's size and its already-converted bytes, and builds an
' FTexture2DMipMap from them at a given file offset. An empty byte array marks the mip as
' external, in which case the compression flag is not stored. GetMipmap compresses the data when
' the profile calls for it and builds the bulk data. For non-external mips, it then checks that
' the bulk's on-disk offset plus the data length lands exactly at offset plus the bulk's computed
' local size.
Imports UPK.Utils.Compressions
Imports UPK.Utils.Core
Imports UPK.Utils.GameProfiles
Imports UPK.Utils.Images
Imports UPK.Utils.PackageProfiles

Namespace Adapters.Objects.Textures.Importers
	Public Class DDSMipmap
		Implements IExternalMipmap

		' Fields
		Private ReadOnly _sizeX As UInteger
		Private ReadOnly _sizeY As UInteger
		Private ReadOnly _imageData As Byte()
		Private ReadOnly _imageDataLenght As Integer
		Private ReadOnly _compressionFlag As CompressionFlag
		Private ReadOnly _isExternal As Boolean

		' Methods
		Public Sub New(sizeX As UInteger, sizeY As UInteger, imageData As Byte(), compressionFlag As CompressionFlag)
			If imageData Is Nothing Then
				Throw New ArgumentNullException("imageData")
			End If


			_sizeX = sizeX
			_sizeY = sizeY
			_imageData = imageData
			' Records the length before any compression. GetMipmap later tests this value to
			' detect an empty mip.
			_imageDataLenght = imageData.Count()

			If _imageDataLenght > 0 Then
				_compressionFlag = compressionFlag
			Else
				_isExternal = True
			End If
		End Sub


		' Properties
		Public ReadOnly Property CompressionFlag As CompressionFlag Implements IExternalMipmap.CompressionFlag
			Get
				Return _compressionFlag
			End Get
		End Property

		Public ReadOnly Property IsExternal As Boolean Implements IExternalMipmap.IsExternal
			Get
				Return _isExternal
			End Get
		End Property

		Public ReadOnly Property SizeX As UInteger Implements IMipmap.SizeX
			Get
				Return _sizeX
			End Get
		End Property

		Public ReadOnly Property SizeY As UInteger Implements IMipmap.SizeY
			Get
				Return _sizeY
			End Get
		End Property


		' Methods
		Public Function GetMipmap(mipIndex As Integer, offset As Long, profile As IPackageProfile, compressionFlag As CompressionFlag) As FTexture2DMipMap Implements IExternalMipmap.GetMipmap
			Dim data As Byte() = _imageData
			' The profile may substitute the compression method. None leaves the data
			' uncompressed.
			Dim currentCompression As CompressionFlag = profile.GetRecompressionMethod(compressionFlag)

			If currentCompression <> CompressionFlag.None Then
				' After this, data holds the compressed bytes, while _imageData.Length is still
				' passed below as the uncompressed size.
				data = CompressedChunk.CreateDiskData(data, profile, currentCompression)
			End If

			Dim bulk As FByteBulkData
			' An empty mip on Xbox 360 gets empty child storage built with UInt32.MaxValue instead
			' of a regular bulk.
			If _imageDataLenght = 0 AndAlso profile.Id.Platform = Platforms.XBox360 Then
				bulk = FByteBulkData.CreateEmptyXBox360ChildStorage(UInt32.MaxValue, profile)
			Else
				bulk = FByteBulkData.Create(currentCompression, offset, data, _imageData.Length, False, False, profile)
			End If

			' Example: offset 1000 and a computed local size of 300 give 1300. A bulk placed at
			' 1100 with 200 data bytes also ends at 1300 and passes the check, while any other end
			' point throws with the difference.
			Dim newOffset As Long = offset + bulk.GetCalculatedLocalDataSize(profile)
			If Not _isExternal Then
				Dim onDiskoffset As Long = bulk.BulkDataOnDisk.Offset + data.Count()
				If onDiskoffset <> newOffset Then
					Throw New InvalidOperationException($"Wrong offset set on BulkDataOnDisk. Expected {newOffset}, actual {onDiskoffset}. Diff is {onDiskoffset - newOffset}")
				End If
			End If

			Return New FTexture2DMipMap(bulk, _sizeX, _sizeY, profile)
		End Function
	End Class
End Namespace
