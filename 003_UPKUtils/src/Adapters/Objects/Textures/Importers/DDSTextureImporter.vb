' Turns a DDS file's mips into injection update data for a single object. CreateTextureUpdateEntry
' passes the old mip storages and the DDS mips to GetExportMips, then wraps the resulting export
' mips together with the object identifier. Each export mip is built here as a DDSMipmap.
Imports UPK.Utils.Compressions
Imports UPK.Utils.Core
Imports UPK.Utils.Images
Imports UPK.Utils.Images.Converters
Imports UPK.Utils.PackageProfiles
Imports UPK.Utils.TexturePacks

Namespace Adapters.Objects.Textures.Importers
	Public Class DDSTextureImporter
		Inherits DDSTextureImporterBase(Of IExternalMipmap)

		' Fields
		Private ReadOnly _dds As IDDSFile
		Private ReadOnly _objectId As IObjectIdentifier

		' Methods
		Public Sub New(dds As IDDSFile, objectId As IObjectIdentifier, pixelFormat As UPixelFormat, profile As IPackageProfile)
			' The profile is passed to the base class as its texture encoding profile, which picks
			' the pixel format converter.
			MyBase.New(pixelFormat, profile.TextureEncoding)

			If dds Is Nothing Then
				Throw New ArgumentNullException("dds")
			End If

			If objectId Is Nothing Then
				Throw New ArgumentNullException("objectId")
			End If


			_dds = dds
			_objectId = objectId
		End Sub

		Public Function CreateTextureUpdateEntry(allOldMips As IEnumerable(Of IMipmapStorage)) As ITextureUpdateData
			Dim exportMips As IEnumerable(Of IExternalMipmap) = GetExportMips(allOldMips, _dds.Mips, False)
			Return New TextureInjectionUpdateData(_objectId, exportMips)
		End Function

		Protected Overrides Function CreateExportMipMap(sizeX As UInteger, sizeY As UInteger, textureData As Byte(), compressionFlag As CompressionFlag, isExternalFile As Boolean) As IExternalMipmap
			' isExternalFile is not passed on, because DDSMipmap decides whether it is external
			' from whether textureData is empty.
			Return New DDSMipmap(sizeX, sizeY, textureData, compressionFlag)
		End Function
	End Class
End Namespace
