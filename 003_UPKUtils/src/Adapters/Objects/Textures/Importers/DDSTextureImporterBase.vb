' Converts DDS mips into the target pixel format and groups the smallest mips under one parent
' storage mip. GetNextMipmap handles mips in sequence. Once the converter judges a mip to be the
' last storage mip, that mip becomes the parent of every later mip, and each later mip is added to
' it as a child. CreateExportMipMap gives a parent mip data built from its own image and all its
' children's images, and gives child mips empty data. The subclass turns each size, data and flag
' set into its export type.
Imports UPK.Utils.Compressions
Imports UPK.Utils.Core
Imports UPK.Utils.Images
Imports UPK.Utils.Images.Converters
Imports UPK.Utils.PackageProfiles
Imports UPK.Utils.TexturePacks

Namespace Adapters.Objects.Textures.Importers
	Public MustInherit Class DDSTextureImporterBase(Of TExportMip)
		Inherits TextureImporterBase(Of IDDSFileMip, IProcessedDDSFileMip, TExportMip)

		' Fields
		Private ReadOnly _pixelFormatInfo As IPixelFormatInfo
		Private ReadOnly _converter As IPixelFormatConverter

		' Methods
		Public Sub New(pixelFormat As UPixelFormat, profile As ITextureEncodingProfile)
			If profile Is Nothing Then
				Throw New ArgumentNullException("profile")
			End If


			_pixelFormatInfo = PixelFormatInfo.Create(pixelFormat)
			_converter = _pixelFormatInfo.CreateConverter(profile)
		End Sub

		Protected Overrides Function CreateExportMipMap(mipmap As IProcessedDDSFileMip, compressionFlag As CompressionFlag, isExternalFile As Boolean, maxParentMipSize As Integer?) As TExportMip
			' Child mips keep this empty array, so their export mips carry no data of their own.
			Dim mipData As Byte() = New Byte(-1) {}
			If mipmap.ParentMip Is Nothing Then
				Dim resolution As New Coords(mipmap.SizeX, mipmap.SizeY)

				If mipmap.ChildMips.Any() Then
					' The parent is converted first at level 0 using maxParentMipSize. Each child
					' then goes in at level i + 1 with the parent's resolution and the running
					' result. For example, an 8x8 parent with 4x4 and 2x2 children makes calls at
					' levels 0, 1 and 2.
					mipData = _converter.ChildMipFromDDSImageData(resolution, resolution, 0, mipmap.RawImageData, Nothing, maxParentMipSize)
					For miplevel As Integer = 0 To mipmap.ChildMips.Count() - 1

						Dim mip As IProcessedDDSFileMip = mipmap.ChildMips.ElementAtOrDefault(miplevel)
						Dim currentMipLevel As Integer = miplevel + 1
						Dim currentResolution As New Coords(mip.SizeX, mip.SizeY)
						mipData = _converter.ChildMipFromDDSImageData(currentResolution, resolution, currentMipLevel, mip.RawImageData, mipData, Nothing)
					Next
				Else
					mipData = _converter.FromDDSImageData(resolution, mipmap.RawImageData)
				End If
			End If

			Return CreateExportMipMap(mipmap.SizeX, mipmap.SizeY, mipData, compressionFlag, isExternalFile)
		End Function

		Protected MustOverride Overloads Function CreateExportMipMap(sizeX As UInteger, sizeY As UInteger, textureData As Byte(), compressionFlag As CompressionFlag, isExternalFile As Boolean) As TExportMip

		Protected Overrides Function GetNextMipmap(previousMipMap As IProcessedDDSFileMip, mipmap As IDDSFileMip) As IProcessedDDSFileMip
			' The pixel format info picks the DDS mip to use, and may take the previous processed
			' mip into account.
			Dim ddsMip As IDDSFileMip = _pixelFormatInfo.GetDDSMip(previousMipMap, mipmap)
			Dim parentMip As IProcessedDDSFileMip = Nothing

			If previousMipMap IsNot Nothing Then
				' Once a parent exists, every later mip stays attached to that same parent.
				If previousMipMap.ParentMip IsNot Nothing Then
					parentMip = previousMipMap.ParentMip
				Else
					' Becomes the parent only when the converter treats its size as the last
					' storage mip. Otherwise the next mip has no parent.
					If _converter.GetIsLastStorageMip(previousMipMap.SizeX, previousMipMap.SizeY) Then
						parentMip = previousMipMap
					End If
				End If
			End If


			Dim currentMipmap As New ProcessedDDSFileMip(ddsMip, parentMip)
			If parentMip IsNot Nothing Then
				' The child is attached here, before CreateExportMipMap reads the parent's
				' ChildMips.
				parentMip.AddChild(currentMipmap)
			End If

			Return currentMipmap
		End Function
	End Class
End Namespace
