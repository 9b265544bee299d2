' Wraps one serialized texture export and reads it, resizes it, rewrites it and resolves its image
' data. The export is read in a fixed order: tagged properties, then the header, then (for some
' profiles) three inline Int32s for size and format, then the mipmap collection, then the trailing
' extra data. Reads are lazy: GetMipmaps and the texture-pack and update methods re-read from the
' export's serialized offset with the mip and access mode they need. Update replaces the mip data,
' then shifts each later section by the size change of the sections before it. The adapter also
' hands the mipmaps their bulk data from a PSF table, an external source package or a texture file
' cache, in that order of precedence.
Imports UPK.Utils.Debug
Imports UPK.Utils.PackageProfiles
Imports UPK.Utils.Adapters.Objects.Properties
Imports UPK.Utils.TexturePacks
Imports UPK.Utils.Adapters.Objects.Textures
Imports UPK.Utils.Images
Imports UPK.Utils.Compressions
Imports UPK.Utils.IO
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.Core
Imports UPK.Utils.BinaryExports
Imports UPK.Utils.GameProfiles
Imports UPK.Utils.ExternalStorages
Imports UPK.Utils.Adapters.Updaters.Results
Imports UPK.Utils.ExternalStorages.TextureFileCaches
Imports UPK.Utils.ExternalStorages.Packages
Imports UPK.Utils.TexturePacks.TFCs
Imports UPK.Utils.Adapters.Objects.Textures.Importers

Namespace Adapters.Objects.Textures
''' <summary>
''' The mipmap collection is built with Me as its owner, so it can call back into the
''' IExternalDataResolver members this class implements.
''' </summary>
Public Class Texture2DAdapter
	Inherits ObjectAdapter
	Implements ITexture2DAdapter

#Region "Fields"
	Private _header As Texture2DHeader
	Private _mipmapCollection As MipmapCollection
	Private _extraData As Texture2DExtraData
	''' <summary>
	''' Undefined means "not resolved yet"; PixelFormat replaces it on first use, and only ClearData
	''' sets it back.
	''' </summary>
	Private _pixelFormat As UPixelFormat = UPixelFormat.Undefined
	Private _pixelFormatName As String
	Private _textureType As TextureType

	Private _tfc As ITFC
	Private _textureCacheFileName As String
	''' <summary>
	''' A separate flag is needed because Nothing is a valid resolved name (no cache property), and
	''' it must not trigger a fresh property lookup on every call.
	''' </summary>
	Private _isTextureCacheFileNameResolved As Boolean

	''' <summary>
	''' These are filled only when the profile keeps size and format inline rather than as
	''' properties; WriteData writes them back as 12 bytes right after the header.
	''' </summary>
	Private _sizeX, _sizeY, _pixelFormatInt32 As Integer
#End Region

#Region "Properties"
	Public ReadOnly Property ObjectName As String Implements ITexture2DAdapter.ObjectName
		Get
			Return _value.ObjectId.ObjectName
		End Get
	End Property

	Public ReadOnly Property SizeX As Integer Implements ITexture2DAdapter.SizeX
		Get
			' Size comes from the SizeX property or from the inline field, depending on where the
			' profile stores it.
			If _package.Profile.Texture2D.HasSizeAndFormatAsProperties Then
				Return GetProperty(Of FObjectIntPropertyAdapter)(UConstants.Texture2DProperties.SizeX)?.Value
			End If
			Return _sizeX
		End Get
	End Property
	Public ReadOnly Property SizeY As Integer Implements ITexture2DAdapter.SizeY
		Get
			If _package.Profile.Texture2D.HasSizeAndFormatAsProperties Then
				Return GetProperty(Of FObjectIntPropertyAdapter)(UConstants.Texture2DProperties.SizeY)?.Value
			End If
			Return _sizeY
		End Get
	End Property
	Public ReadOnly Property OriginalSizeX As Integer Implements ITexture2DAdapter.OriginalSizeX
		Get
			Return GetProperty(Of FObjectIntPropertyAdapter)(UConstants.Texture2DProperties.OriginalSizeX)?.Value
		End Get
	End Property
	Public ReadOnly Property OriginalSizeY As Integer Implements ITexture2DAdapter.OriginalSizeY
		Get
			Return GetProperty(Of FObjectIntPropertyAdapter)(UConstants.Texture2DProperties.OriginalSizeY)?.Value
		End Get
	End Property

	Public ReadOnly Property TextureFileCacheName As String Implements ITexture2DAdapter.TextureFileCacheName
		Get
			' The name property form is tried first; the string form is used only when it is
			' absent. The string form may carry the cache extension, which is stripped so both
			' forms give the bare name. For example, "Foo" followed by TFCExtension becomes "Foo".
			If Not _isTextureCacheFileNameResolved Then
				Dim name = GetProperty(Of FObjectNamePropertyAdapter)(UConstants.Texture2DProperties.TextureFileCacheName)
				If name IsNot Nothing Then
					_textureCacheFileName = name.Value.ToString
				Else
					Dim asString = GetProperty(Of FObjectStrPropertyAdapter)(UConstants.Texture2DProperties.TextureFileCacheName)
					If asString IsNot Nothing Then
						_textureCacheFileName = asString.Value.ToString
						If _textureCacheFileName.EndsWith(UConstants.TFCExtension) Then
							_textureCacheFileName = _textureCacheFileName.Substring(0, _textureCacheFileName.Length - UConstants.TFCExtension.Length)
						End If
					End If
				End If
				_isTextureCacheFileNameResolved = True
			End If
			Return _textureCacheFileName
		End Get
	End Property
	Public ReadOnly Property StorageType As StorageType Implements ITexture2DAdapter.StorageType
		Get
			' Until the mip collection has been read, the storage kind cannot be known.
			If Not _mipmapCollection.IsLoaded Then
				Return StorageType.Undetermined
			End If
			' A TFC-stored mip with no cache name is reported as ExternalPackage, which matches
			' GetExternalData falling back to a source package when the name is empty.
			If _mipmapCollection.StorageType = StorageType.TFC AndAlso String.IsNullOrEmpty(TextureFileCacheName) Then
				Return StorageType.ExternalPackage
			End If
			Return _mipmapCollection.StorageType
		End Get
	End Property
	Public ReadOnly Property PixelFormat As UPixelFormat Implements ITexture2DAdapter.PixelFormat
		Get
			If _pixelFormat = UPixelFormat.Undefined Then
				' PF_NormalMap_HQ is not an enum member, so it is mapped to BC5 explicitly before
				' parsing.
				If PixelFormatName = "PF_NormalMap_HQ" Then
					_pixelFormat = UPixelFormat.PF_BC5
				ElseIf String.IsNullOrEmpty(PixelFormatName) OrElse Not [Enum].TryParse(PixelFormatName, _pixelFormat) Then
					_pixelFormat = UPixelFormat.NotSupported
				End If
			End If
			Return _pixelFormat
		End Get
	End Property
	Public ReadOnly Property PixelFormatName As String Implements ITexture2DAdapter.PixelFormatName
		Get
			' Three property encodings are tried in turn, and each later one runs only while the
			' name is still empty: byte-as-enum, then byte-as-name, then a raw byte cast through
			' EPixelFormat.
			If _package.Profile.Texture2D.HasSizeAndFormatAsProperties Then
				If String.IsNullOrEmpty(_pixelFormatName) Then
					_pixelFormatName = GetProperty(Of FObjectByteAsEnumPropertyAdapter8)(UConstants.Texture2DProperties.Format)?.Value.ToString
				End If
				If String.IsNullOrEmpty(_pixelFormatName) Then
					_pixelFormatName = GetProperty(Of FObjectByteAsNamePropertyAdapter)(UConstants.Texture2DProperties.Format)?.Value.ToString
				End If
				If String.IsNullOrEmpty(_pixelFormatName) Then
					Dim formatProperty = GetProperty(Of FObjectBytePropertyAdapter)(UConstants.Texture2DProperties.Format)
					If formatProperty IsNot Nothing Then
						' On profiles flagged IsBC7StoredAsEnum22, a raw value of 22 is read as
						' BC7 rather than cast through EPixelFormat.
						If _package.Profile.Texture2D.IsBC7StoredAsEnum22 AndAlso formatProperty.Value = 22 Then
							_pixelFormatName = "PF_BC7"
						Else
							_pixelFormatName = CType(formatProperty.Value, EPixelFormat).ToString
						End If
					End If
				End If
			Else
				' The inline path is recomputed on every call from the Int32 read in
				' ReadWithLoadMode.
				_pixelFormatName = CType(_pixelFormatInt32, EPixelFormat).ToString
			End If
			Return _pixelFormatName
		End Get
	End Property

	Public ReadOnly Property SourceFilePath As String Implements ITexture2DAdapter.SourceFilePath
		Get
			Return GetProperty(Of FObjectStrPropertyAdapter)(UConstants.Texture2DProperties.SourceFilePath)?.ValueString
		End Get
	End Property

	Public ReadOnly Property SourceFileTimestamp As String Implements ITexture2DAdapter.SourceFileTimestamp
		Get
			Return GetProperty(Of FObjectStrPropertyAdapter)(UConstants.Texture2DProperties.SourceFileTimestamp)?.ValueString
		End Get
	End Property
	Public ReadOnly Property MipmapCount As Integer Implements ITexture2DAdapter.MipmapCount
		Get
			Return _mipmapCollection.MipCount
		End Get
	End Property
	Public ReadOnly Property TextureType As TextureType Implements ITexture2DAdapter.TextureType
		Get
			Return _textureType
		End Get
	End Property

	Public Overrides ReadOnly Property ExtraDataSize As Long
		Get
			' The base class size is used only while _extraData is Nothing. The constructor and
			' ClearData both assign it.
			If _extraData Is Nothing Then
				Return MyBase.ExtraDataSize
			End If
			Return _extraData.ExtraDataSize
		End Get
	End Property

	Public ReadOnly Property Header As Texture2DHeader Implements ITexture2DAdapter.Header
		Get
			Return _header
		End Get
	End Property
	Public ReadOnly Property ExtraData As Texture2DExtraData Implements ITexture2DAdapter.ExtraData
		Get
			Return _extraData
		End Get
	End Property
#End Region

#Region "Constructors"
	Public Sub New(package As IPackageAdapter, adapterFactory As IAdapterFactory, objectDescriptor As ObjectDescriptors.IObjectDescriptor, value As IObjectExportAdapter)
		MyBase.New(package, adapterFactory, objectDescriptor, value)
		' The type is first guessed from the name alone. ReadWithLoadMode may replace it once it
		' finds that only one mip is used.
		_textureType = TextureTypeProvider.GetTextureType(ObjectName, False)
		_header = New Texture2DHeader(package.Profile)
		_mipmapCollection = New MipmapCollection(value.ObjectId.Id, package, Me)
		' Extra data is told where the export's serialized data ends, so it knows its own extent.
		_extraData = New Texture2DExtraData(package.Profile, value.SerializedData.EndOffset)
	End Sub
#End Region

#Region "Methods"
	''' <summary>
	''' Each section keeps its own absolute offsets, so every section is shifted by the same
	''' increment.
	''' </summary>
	Public Overrides Sub ShiftLocalOffsets(increment As Long, profile As IPackageProfile)
		MyBase.ShiftLocalOffsets(increment, profile)
		_header.ShiftLocalOffsets(increment, profile)
		_mipmapCollection.ShiftLocalOffsets(increment, profile)
		_extraData.ShiftLocalOffsets(increment, profile)
	End Sub
	Public Function GetHasMipmap(bulkDataOffset As Long) As Boolean Implements ITexture2DAdapter.GetHasMipmap
		' The first used mip is checked first. All used mips are loaded and scanned only when its
		' offset does not match.
		Dim firstMip = GetMipmaps(MipLoadMode.FirstUsed, AccessMode.ReadOnly).FirstOrDefault
		Dim hasFirstMip As Boolean = False

		If firstMip IsNot Nothing Then
			If firstMip.BulkDataOnDisk.Offset = bulkDataOffset Then
				hasFirstMip = True
			Else
				hasFirstMip = GetMipmaps(MipLoadMode.AllUsed, AccessMode.ReadOnly).Any(Function(x)
																					   Return x.BulkDataOnDisk.Offset = bulkDataOffset
																				   End Function)
				' If the collection is still not loaded after the scan, the answer is True rather
				' than False.
				If Not _mipmapCollection.IsLoaded Then
					hasFirstMip = True
				End If
			End If
		End If

		Return hasFirstMip
	End Function
#End Region

#Region "Mipmaps Methods"
	Public Function GetMipmaps(loadMode As MipLoadMode, dataLoadMode As AccessMode, Optional throwMipErrors As Boolean = False) As IEnumerable(Of IMipmapAdapter) Implements ITexture2DAdapter.GetMipmaps
		' Inject and Import always force a re-read, even when the mips are already loaded, because
		' those modes also load the data needed for rewriting.
		If _mipmapCollection.MustLoad(loadMode) OrElse dataLoadMode = AccessMode.Inject OrElse dataLoadMode = AccessMode.Import Then
			Using reader = _package.CreateReader(ExportObject.SerializedData.Offset)
				' The public Read overload is used here, so EndRead runs after the partial read.
				Read(reader, loadMode, dataLoadMode, _package.Profile, throwMipErrors)
			End Using
		End If
		Return _mipmapCollection.GetMips(loadMode)
	End Function

	Public Function GetFirstResolvedMip(externalStorageResolver As IExternalStorageResolver) As IMipmapAdapter Implements ITexture2DAdapter.GetFirstResolvedMip
		Dim resolved As IMipmapAdapter = Nothing
		Dim firstMip = GetMipmaps(MipLoadMode.FirstUsed, AccessMode.ReadOnly).FirstOrDefault
		If firstMip IsNot Nothing Then
			' When the first used mip fails to load, the used mips are tried from index 1 onward,
			' since index 0 is the one that just failed. The result is Nothing when no mip exists
			' or every mip fails.
			If firstMip.GetImageData(externalStorageResolver, False).HasLoadingError Then
				Dim mipmaps = GetMipmaps(MipLoadMode.AllUsed, AccessMode.ReadOnly)
				If mipmaps.Count > 1 Then
					For i = 1 To mipmaps.Count - 1
						If Not mipmaps(i).GetImageData(externalStorageResolver, False).HasLoadingError Then
							resolved = mipmaps(i)
							Exit For
						End If
					Next
				End If
			Else
				resolved = firstMip
			End If
		End If
		Return resolved
	End Function
#End Region

#Region "Texture Packs"
	Public Function GetExternalPackageTextureData(externalTextureUpdateResult As ITextureUpdateResult) As ITextureUpdateData Implements ITexture2DAdapter.GetExternalPackageTextureData
		Using reader = _package.CreateReader(ExportObject.SerializedData.Offset)
			' All mips are read so the importer receives the complete AllMips list to match
			' against, and mip read errors are thrown instead of suppressed.
			ReadWithLoadMode(reader, MipLoadMode.All, AccessMode.ReadOnly, _package.Profile, True)
		End Using

		Dim importer As New ExternalPackageTextureImporter(externalTextureUpdateResult, PixelFormat)
		Return importer.CreateTextureUpdateEntry(_mipmapCollection.AllMips)
	End Function

	Public Function GetDDSTextureData(ddsFileInfo As System.IO.FileInfo) As ITextureUpdateData Implements ITexture2DAdapter.GetDDSTextureData
		Using reader = _package.CreateReader(ExportObject.SerializedData.Offset)
			ReadWithLoadMode(reader, MipLoadMode.All, AccessMode.ReadOnly, _package.Profile, True)
		End Using

		Dim ddsImage = DDSFile.FromFile(ddsFileInfo, True)
		' The DDS is validated against this texture's size, format and mip count. The result also
		' depends on whether the package has a bulk data table.
		Dim errorMessage = ddsImage.GetImportErrorMessage(GetTextureInfo(), _package.Profile.Summary.HasBulkDataTable)
		Dim importer As New DDSTextureImporter(ddsImage, ExportObject.ObjectId, PixelFormat, _package.Profile)

		' The error is thrown only after the importer is built, but before any update entry is
		' created.
		If Not String.IsNullOrEmpty(errorMessage) Then
			Throw New InvalidOperationException(errorMessage)
		End If

		Return importer.CreateTextureUpdateEntry(_mipmapCollection.AllMips)
	End Function

	Public Function GetExportTextureEntry(ddsFileInfo As System.IO.FileInfo, outputDir As System.IO.DirectoryInfo, packageFolder As IPackageFolder, version As Integer, enableTFCs As Boolean, localTFCFactory As ITFCFactory, externalTFCFactory As ITFCFactory) As FTextureEntry Implements ITexture2DAdapter.GetExportTextureEntry
		' Packages with a PSF table never use texture file caches here, whatever the caller
		' passed.
		If _package.Profile.Summary.HasPSFTable Then enableTFCs = False
		Using reader = _package.CreateReader(ExportObject.SerializedData.Offset)
			ReadWithLoadMode(reader, MipLoadMode.All, AccessMode.ReadOnly, _package.Profile, True)
		End Using

		Dim ddsImage = DDSFile.FromFile(ddsFileInfo, True)
		Dim errorMessage = ddsImage.GetImportErrorMessage(GetTextureInfo(), _package.Profile.Summary.HasBulkDataTable)
		Dim importer As New DDSTexturePackImporter(ExportObject.ObjectId, PixelFormat, localTFCFactory, externalTFCFactory, _package.Profile)

		If Not String.IsNullOrEmpty(errorMessage) Then
			Throw New InvalidOperationException(errorMessage)
		End If

		Return importer.CreateFTextureEntry(_mipmapCollection.AllMips, ddsImage, outputDir, packageFolder, version, enableTFCs)
	End Function
#End Region

#Region "Update Methods"
	Public Overrides Sub UpdateAndSaveOffsets(increment As Long, minOffset As Long?)
		Using reader = _package.CreateReader(ExportObject.SerializedData.Offset)
			' An Inject read first loads every section, so each one holds current offsets before
			' the increment is applied.
			ReadWithLoadMode(reader, MipLoadMode.All, AccessMode.Inject, _package.Profile, True)
		End Using
		MyBase.UpdateAndSaveOffsets(increment, minOffset)
		_header.UpdateLocalOffsets(increment, minOffset, _package)
		_mipmapCollection.UpdateLocalOffsets(increment, minOffset)
		_extraData.UpdateLocalOffsets(increment, minOffset, _package)
	End Sub

	Public Overrides Function GetLocalOffsetRecords(profile As IPackageProfile) As IEnumerable(Of ILocalOffsetRecord)
		Dim records As New List(Of ILocalOffsetRecord)

		' An Inject read is required so the header, mip and extra-data sections all have offsets
		' to report. Records come out in serialized order.
		Using reader = _package.CreateReader(ExportObject.SerializedData.Offset)
			ReadWithLoadMode(reader, MipLoadMode.All, AccessMode.Inject, _package.Profile, True)
		End Using

		records.AddRange(MyBase.GetLocalOffsetRecords(profile))
		records.AddRange(_header.GetLocalOffsetRecords(profile))
		records.AddRange(_mipmapCollection.GetLocalOffsetRecords(profile))
		records.AddRange(_extraData.GetLocalOffsetRecords(profile))
		Return records
	End Function

	Public Function Update(textureEntry As ITextureUpdateData) As ObjectUpdateResult Implements ITexture2DAdapter.Update
		Using reader = _package.CreateReader(ExportObject.SerializedData.Offset)
			ReadWithLoadMode(reader, MipLoadMode.All, AccessMode.Inject, _package.Profile, True)
		End Using
		' This is the export's local size before any change, and it is returned in the result.
		Dim prevLocalDataSize = GetCalculatedLocalDataSize(_package.Profile)

		If CurrentDebugLevel.Value = DebugLevel.Verbose Then Print()

		Dim textureProfile = _package.Profile.Texture2D

		'UPDATING PROPERTIES
		Dim propertyFirstOffset = GetPropertiesEndOffset()
		' UpdateProperties returns without changes when the package has a bulk data table, and
		' then firstIncrement is 0.
		UpdateProperties(textureEntry.SizeX, textureEntry.SizeY, textureEntry.MipCount, textureEntry.TFCName, textureEntry.TFCIndex)
		Dim firstIncrement = GetPropertiesEndOffset() - propertyFirstOffset
		' Only the header is shifted now. The mip collection is rewritten at a freshly computed
		' offset, and the extra data is shifted later by the combined change.
		_header.ShiftLocalOffsets(firstIncrement, _package.Profile)

		'UPDATING IMAGE DATA
		Dim prevMipmapDataLength = _mipmapCollection.GetCalculatedLocalDataSize(_package.Profile)
		' This offset already includes the resized properties and the shifted header, so the mips
		' are laid out where they will actually sit.
		Dim afterHeaderOffset = GetAfterHeaderOffset(_package.Profile)
		_mipmapCollection.Update(textureEntry, afterHeaderOffset)
		Dim deltaLocalDataSize = _mipmapCollection.GetCalculatedLocalDataSize(_package.Profile) - prevMipmapDataLength
		' Mip index properties are derived from the new mip list, so this must run after the
		' collection is updated.
		UpdateMipIndexProperties()
		' Extra data follows the mips, so it moves by both changes. For example, properties
		' growing by 8 bytes and mip data shrinking by 100 bytes give a shift of -92.
		_extraData.ShiftLocalOffsets(firstIncrement + deltaLocalDataSize, _package.Profile)

		If CurrentDebugLevel.Value = DebugLevel.Verbose Then Print()

		' This holds the recomputed total local size after the update, not a difference. Both
		' sizes are narrowed to Integer for the result.
		Dim deltaSize = GetCalculatedLocalDataSize(_package.Profile)

		Return New ObjectUpdateResult(Me, False, True, False, 0, CInt(prevLocalDataSize), CInt(deltaSize))
	End Function

	Public Overrides Sub Print()
		' The used mips are loaded first so the collection has content to print.
		GetMipmaps(MipLoadMode.AllUsed, AccessMode.ReadOnly)
		MyBase.Print()
		_mipmapCollection.Print()
		_extraData.Print()
	End Sub

	Public Overrides Function GetCalculatedLocalDataSize(profile As IPackageProfile) As Long
		Dim totalSize = MyBase.GetCalculatedLocalDataSize(profile)
		totalSize += _header.GetCalculatedLocalDataSize(profile)
		If Not profile.Texture2D.HasSizeAndFormatAsProperties Then
			' These are the three inline Int32s (SizeX, SizeY, format) written by WriteData when
			' the profile does not store them as properties.
			totalSize += 12
		End If
		totalSize += _mipmapCollection.GetCalculatedLocalDataSize(profile)
		totalSize += _extraData.GetCalculatedLocalDataSize(profile)
		Return totalSize
	End Function

	Public Function GetExternalData(data As IBulkDataStorage, externalStorageResolver As IExternalStorageResolver, index As Integer, throwErrors As Boolean) As Byte() Implements IExternalDataResolver.GetExternalData
		' Data comes from the PSF table when the profile has one, otherwise from an external
		' package when there is no cache name, otherwise from the named texture file cache.
		If _package.Profile.Summary.HasPSFTable Then
			Return _package.PSFStorage.ReadDataBlock(BulkDataId, index)
		ElseIf String.IsNullOrEmpty(TextureFileCacheName) Then
			Dim package = externalStorageResolver.GetTextureSourcePackage(ExportObject.ObjectId, data.Offset)
			' With throwErrors False, a missing package yields Nothing instead of an exception.
			If package Is Nothing Then
				If throwErrors Then
					Throw New InvalidOperationException($"External package not found for {Id}")
				End If
			End If
			Return package?.GetData(data, _package.Profile)
		End If

		Dim tfcFile = GetTFC(externalStorageResolver, data.Offset, throwErrors)
		Return tfcFile?.GetData(data, _package.Profile)
	End Function

	Public Sub ClearExternalData(data As IBulkDataStorage, resolver As IExternalStorageResolver, throwErrors As Boolean) Implements IExternalDataResolver.ClearExternalData
		' Only cache-file data is cleared. PSF and external-package data are left untouched.
		If Not String.IsNullOrEmpty(TextureFileCacheName) Then
			Dim tfcFile = GetTFC(resolver, data.Offset, throwErrors)
			tfcFile?.ClearData(data)
		End If
	End Sub

	Public Function GetTextureInfo() As ITextureInfo Implements ITexture2DAdapter.GetTextureInfo
		Dim info As New TextureInfo
		' Sizes start from the properties or the inline fields. The first used mip's own size
		' overrides them when a mip is available.
		info.SizeX = CUInt(SizeX)
		info.SizeY = CUInt(SizeY)
		info.PixelFormat = PixelFormat
		info.PixelFormatName = PixelFormatName
		info.MipCount = MipmapCount
		Dim mip = GetMipmaps(MipLoadMode.FirstUsed, AccessMode.ReadOnly).FirstOrDefault
		If mip IsNot Nothing Then
			info.SizeX = mip.SizeX
			info.SizeY = mip.SizeY
			' IsUITexture is set only when a used mip exists, so a texture with no mips reports
			' False.
			info.IsUITexture = Me.TextureType = TextureType.UI
		End If

		Return info
	End Function

#Region "Obsolete"
	Public Function GetPackageExternalStorageOffset() As Long? Implements ITexture2DAdapter.GetPackageExternalStorageOffset
		Dim offset As Long? = Nothing
		' An offset is returned only for forced exports with no cache name whose largest used mip
		' lives in an external file. Otherwise the result is Nothing.
		If String.IsNullOrEmpty(TextureFileCacheName) AndAlso ExportObject.ForcedExport Then
			Dim maxSizeMip = GetMipmaps(MipLoadMode.FirstUsed, AccessMode.ReadOnly).FirstOrDefault
			If maxSizeMip IsNot Nothing Then
				If maxSizeMip.StorageType = Core.BulkDataStorageType.ExternalFile Then
					offset = maxSizeMip.BulkDataOnDisk.Offset
				End If
			End If
		End If

		Return offset
	End Function
#End Region
#End Region

#Region "Objects adapters methods"
	Public Overrides Sub Read(reader As IUBinaryReader, profile As IPackageProfile)
		' A plain Read parses properties and header but loads no mip data, in read-only mode.
		Read(reader, MipLoadMode.None, AccessMode.ReadOnly, profile, False)
	End Sub
	Public Overloads Sub Read(reader As IUBinaryReader, mipLoadMode As MipLoadMode, dataLoadMode As AccessMode, profile As IPackageProfile, throwMipmapErrors As Boolean)
		' The start position is kept so EndRead can compare it with where reading stopped.
		Dim startOffset = reader.Position

		ReadWithLoadMode(reader, mipLoadMode, dataLoadMode, profile, throwMipmapErrors)

		EndRead(startOffset, reader.Position, profile)
	End Sub

	Public Function GetTFCName(resolver As IExternalStorageResolver, offset As Long) As String Implements IExternalDataResolver.GetTFCName
		' If the cache cannot be resolved, the name is built from the property plus the extension.
		' Otherwise the resolved file's real name is used.
		If GetTFC(resolver, offset, False) Is Nothing Then
			Return $"{TextureFileCacheName}{UConstants.TFCExtension}"
		Else
			Return GetTFC(resolver, offset, False)?.FileInfo?.Name
		End If
	End Function

	Public Function GetTFC(resolver As IExternalStorageResolver, offset As Long, throwError As Boolean) As ITFC Implements IExternalDataResolver.GetTFC
		' With no cache name the resolver is never consulted.
		If String.IsNullOrEmpty(TextureFileCacheName) Then
			Return Nothing
		End If
		Return resolver.GetTFC(_package.PackageFolder, TextureFileCacheName, offset, throwError)
	End Function

	Public Sub ClearImageData(resolver As IExternalStorageResolver, throwErrors As Boolean) Implements ITexture2DAdapter.ClearImageData
		_mipmapCollection.ClearImageData(resolver, throwErrors)
	End Sub


	Public Overrides Sub ClearData()
		MyBase.ClearData()
		' Each parsed section and cached value is replaced, so the next read starts from scratch.
		' _textureType is not reset here.
		_header = New Texture2DHeader(_package.Profile)
		_mipmapCollection = New MipmapCollection(_value.ObjectId.Id, _package, Me)
		_extraData = New Texture2DExtraData(_package.Profile, _value.SerializedData.EndOffset)
		_isTextureCacheFileNameResolved = False
		_pixelFormat = UPixelFormat.Undefined
		_pixelFormatName = Nothing
	End Sub

	Public Function GetLocalSeparateData(index As Integer) As Byte() Implements IExternalDataResolver.GetLocalSeparateData
		' BulkDataId and the index select the entry in the package's bulk data table. Compressed
		' entries come back decompressed through GetBulkData.
		Dim bulkData = _package.GetBulkDataStorage(BulkDataId, index)
		Dim diskData As Byte() = {}
		Using reader = _package.CreateReader(bulkData.Offset)
			diskData = GetBulkData(bulkData, reader)
		End Using
		Return diskData
	End Function
	Public Sub WriteLocalSeparateData(diskData As Byte(), index As Integer) Implements IExternalDataResolver.WriteLocalSeparateData
		Dim bulkData = _package.GetBulkDataStorage(BulkDataId, index)
		' The write overwrites the existing slot in place, so the byte count must match exactly.
		' That way no offsets elsewhere need shifting.
		If bulkData.DiskSize <> diskData.Length Then
			Throw New InvalidOperationException($"Cannot write {diskData.Length}B over local separate data with size {bulkData.DiskSize}B")
		End If
		Using writer = _package.CreateWriter(bulkData.Offset)
			writer.WriteBytes(diskData)
		End Using
	End Sub
	Public Sub WritePSFData(uncompressedData As Byte(), index As Integer) Implements IExternalDataResolver.WritePSFData
		' PSF blocks are keyed by the same owner key as the bulk data table.
		_package.PSFStorage.WriteDataBlock(BulkDataId, index, uncompressedData)
	End Sub


	Protected Overrides ReadOnly Property UnsupportedData As Byte()
		Get
			Return _extraData.UnsupportedData
		End Get
	End Property


	Protected Overrides Function GetCalculatedReadSize(profile As IPackageProfile) As Long
		' Header and mip sizes count only after the header has been read, and extra data only
		' after it has loaded. The 12 inline bytes count whenever the profile stores them, even
		' before a read.
		Dim totalSize = MyBase.GetCalculatedLocalDataSize(profile)
		If _header.IsLoaded Then
			totalSize += _header.GetCalculatedLocalDataSize(profile)
			totalSize += _mipmapCollection.GetCalculatedLocalDataSize(profile)
			If _extraData.IsLoaded Then
				totalSize += _extraData.GetCalculatedLocalDataSize(profile)
			End If
		End If
		If Not profile.Texture2D.HasSizeAndFormatAsProperties Then
			totalSize += 12
		End If
		Return totalSize
	End Function

	Protected Overrides Sub WriteData(writer As IUBinaryWriter, profile As IPackageProfile)
		If Not profile.Texture2D.IsSupported Then
			Throw New NotSupportedException(profile.Texture2D.UnsupportedProfileMessage)
		End If
		' The write order mirrors ReadWithLoadMode, section by section, so a read followed by a
		' write keeps the layout.
		WriteProperties(writer, profile)
		_header.Write(writer, profile)
		If Not profile.Texture2D.HasSizeAndFormatAsProperties Then
			writer.WriteInt32(_sizeX)
			writer.WriteInt32(_sizeY)
			writer.WriteInt32(_pixelFormatInt32)
		End If
		_mipmapCollection.Write(writer, profile)
		_extraData.Write(writer, profile)
	End Sub

	Protected Overrides Sub ReadAllData(reader As IUBinaryReader, profile As IPackageProfile)
		' Import mode also reads the extra data, so a full read covers every section.
		ReadWithLoadMode(reader, MipLoadMode.All, AccessMode.Import, profile, False)
	End Sub
#End Region

	Private Function GetBulkData(bulkData As IBulkDataStorage, reader As IUBinaryReader) As Byte()
		Dim data As Byte() = {}
		' Uncompressed entries are read as DiskSize raw bytes. Compressed ones are decoded through
		' CompressedChunk using the entry's flag.
		If bulkData.CompressionFlag = CompressionFlag.None Then
			data = reader.ReadBytes(bulkData.DiskSize)
		Else
			data = CompressedChunk.ReadUncompressedData(reader, _package.Profile, bulkData.CompressionFlag)
		End If
		Return data
	End Function
	Private ReadOnly Property BulkDataId As ULong
		Get
			' The CookedBulkDataOwnerKey property is the key into both the PSF storage and the
			' bulk data table. Without it, none of the separate-data methods can work, so they
			' throw.
			Dim bulkDataProperty = GetProperty(Of FObjectUInt64PropertyAdapter)(UConstants.Texture2DProperties.CookedBulkDataOwnerKey)
			If bulkDataProperty Is Nothing Then
				Throw New InvalidOperationException($"Cannot resolved local separate date id. {UConstants.Texture2DProperties.CookedBulkDataOwnerKey} property not found")
			End If
			Return bulkDataProperty.Value
		End Get
	End Property

#Region "Read methods"
	Private Sub ReadWithLoadMode(reader As IUBinaryReader, mipLoadMode As MipLoadMode, dataLoadMode As AccessMode, profile As IPackageProfile, throwMipmapErrors As Boolean)
		' Once the export is marked imported, reading from the package is skipped entirely.
		If _isImported Then Return
		If Not _package.Profile.Texture2D.IsSupported Then
			Throw New NotSupportedException(_package.Profile.Texture2D.UnsupportedProfileMessage)
		End If
		MyBase.ReadData(reader, profile)

		' Import and Inject need the header in a form that can later be rewritten, so the header
		' is told which mode applies.
		Dim forUpdateImageData = (dataLoadMode = AccessMode.Import OrElse dataLoadMode = AccessMode.Inject)
		_header.Read(reader, forUpdateImageData, profile)
		If Not profile.Texture2D.HasSizeAndFormatAsProperties Then
			_sizeX = reader.ReadInt32(IODataType.Any)
			_sizeY = reader.ReadInt32(IODataType.Any)
			_pixelFormatInt32 = reader.ReadInt32(IODataType.Any)
		End If
		_mipmapCollection.Read(reader, mipLoadMode, dataLoadMode, throwMipmapErrors)
		If _mipmapCollection.IsSingleUsedMip Then
			'Overriding texture type, we have only low resolution mipmap data. 
			_textureType = TextureTypeProvider.GetTextureType(ObjectName, True)
		End If

		' Extra data is read only for Import or Inject, or to re-read it once it has already
		' loaded. A read-only first pass stops after the mips.
		If dataLoadMode = AccessMode.Import OrElse dataLoadMode = AccessMode.Inject OrElse _extraData.IsLoaded Then
			' The end offset from the base class bounds the extra data, which runs to the end of
			' the serialized export.
			_extraData.UpdateEndOffset(_endOffset)
			_extraData.Read(reader, profile)
		End If
	End Sub
#End Region

#Region "Update export methods"

	Private Sub UpdateProperties(sizeX As UInteger, sizeY As UInteger, mipCount As Integer, tfcName As String, tfcIndex As Integer?)
		If _package.Profile.Summary.HasBulkDataTable Then
			Return
		End If
		' With a single mip, the original size properties, and the size properties when the game
		' profile asks for it, are set from the entry. Mip index properties are dropped.
		If mipCount = 1 Then
			UpdateIntProperty(UConstants.Texture2DProperties.OriginalSizeX, CInt(sizeX))
			UpdateIntProperty(UConstants.Texture2DProperties.OriginalSizeY, CInt(sizeY))
			If _package.GameProfile.UpdateUITextureSizeProperties Then
				UpdateIntProperty(UConstants.Texture2DProperties.SizeX, CInt(sizeX))
				UpdateIntProperty(UConstants.Texture2DProperties.SizeY, CInt(sizeY))
			End If
			' The cache name is removed only when neither header nor extra data still reference a
			' cache, and only if the game profile allows cleanup.
			If Not ExtraDataUsesTFC AndAlso _package.GameProfile.EnableTFCNamePropertyCleanup Then
				RemoveProperty(UConstants.Texture2DProperties.TextureFileCacheName)
			End If
			RemoveProperty(UConstants.Texture2DProperties.FirstResourceMemMip)
			RemoveProperty(UConstants.Texture2DProperties.MipTailBaseIdx)
		Else
			If _package.Profile.Texture2D.HasSizeAndFormatAsProperties Then
				UpdateIntProperty(UConstants.Texture2DProperties.SizeX, CInt(sizeX))
				UpdateIntProperty(UConstants.Texture2DProperties.SizeY, CInt(sizeY))
			Else
				_sizeX = CInt(sizeX)
				_sizeY = CInt(sizeY)
			End If
			UpdateIntProperty(UConstants.Texture2DProperties.OriginalSizeX, CInt(sizeX))
			UpdateIntProperty(UConstants.Texture2DProperties.OriginalSizeY, CInt(sizeY))
			If Not String.IsNullOrEmpty(tfcName) Then
				If _package.Profile.Texture2D.HasTFCNameAsStringWithExtension Then
					Dim tfcNameValue = String.Empty
					' The index becomes part of the file name. For example, "Tex" with index 2
					' gives "Tex_2" followed by TFCExtension, and index -1 gives "Tex" followed by
					' TFCExtension.
					If tfcIndex.Value >= 0 Then
						tfcNameValue = $"{tfcName}_{tfcIndex.Value}{UConstants.TFCExtension}"
					Else
						tfcNameValue = $"{tfcName}{UConstants.TFCExtension}"
					End If
					UpdateStrProperty(UConstants.Texture2DProperties.TextureFileCacheName, tfcNameValue)
				Else
					' In the name-property form the index is carried as the name suffix, offset by
					' one. For example, index 0 is stored as suffix 1.
					Dim uName = _package.Names.GetUNameIndex(tfcName)
					uName.Suffix = tfcIndex.Value + 1
					UpdateUNameProperty(UConstants.Texture2DProperties.TextureFileCacheName, uName)
				End If
			ElseIf Not ExtraDataUsesTFC AndAlso _package.GameProfile.EnableTFCNamePropertyCleanup Then
				RemoveProperty(UConstants.Texture2DProperties.TextureFileCacheName)
			End If
			' FirstResourceMemMip is kept at 0 where cache storage is possible or names carry the
			' extension. Otherwise it is removed.
			If _package.CanUseTFC OrElse _package.Profile.Texture2D.HasTFCNameAsStringWithExtension Then
				UpdateIntProperty(UConstants.Texture2DProperties.FirstResourceMemMip, 0)
			Else
				RemoveProperty(UConstants.Texture2DProperties.FirstResourceMemMip)
			End If
		End If
	End Sub

	Private Sub UpdateMipIndexProperties()
		Dim tailIndex As Integer
		If HasProperty(UConstants.Texture2DProperties.FirstResourceMemMip) Then
			' The first mip that is non-empty and not in an external file gives the first
			' in-memory index. The default is 0.
			Dim firstMipMapIndex As Integer = _mipmapCollection.GetMipIndex(Function(x) x.FirstOrDefault(Function(i) Not i.IsEmpty AndAlso i.StorageType <> Core.BulkDataStorageType.ExternalFile), 0)
			UpdateIntProperty(UConstants.Texture2DProperties.FirstResourceMemMip, firstMipMapIndex)
		End If
		' The tail index is the last non-empty mip that is not a submip, defaulting to MipCount -
		' 1. It is written to MipTailBaseIdx, or else to MipTailInfo, whichever exists.
		tailIndex = _mipmapCollection.GetMipIndex(Function(x) x.LastOrDefault(Function(i) Not i.IsEmpty AndAlso Not i.IsSubmip), _mipmapCollection.MipCount - 1)
		If HasProperty(UConstants.Texture2DProperties.MipTailBaseIdx) Then
			UpdateIntProperty(UConstants.Texture2DProperties.MipTailBaseIdx, tailIndex)
		ElseIf HasProperty(UConstants.Texture2DProperties.MipTailInfo) Then
			UpdateIntProperty(UConstants.Texture2DProperties.MipTailInfo, tailIndex)
		End If
	End Sub

	Private ReadOnly Property ExtraDataUsesTFC As Boolean
		Get
			' Either the header or the extra data referencing a cache keeps the cache name
			' property from being removed.
			If Header.UsesTFC Then Return True
			If _extraData.UsesTFC Then Return True
			Return False
		End Get
	End Property

	Public ReadOnly Property PSFFileInfo As System.IO.FileInfo Implements ITexture2DAdapter.PSFFileInfo
		Get
			' The file sits beside the package with the same name and the PSF extension.
			Return New System.IO.FileInfo(System.IO.Path.ChangeExtension(_package.FileInfo.FullName, UConstants.PSFExtension))
		End Get
	End Property
#End Region

#Region "Common methods"

	Public ReadOnly Property EncodingProfile As ITextureEncodingProfile Implements ITexture2DAdapter.EncodingProfile
		Get
			Return _package.Profile.TextureEncoding
		End Get
	End Property

	Private Function GetAfterHeaderOffset(profile As IPackageProfile) As Long
		' This is where the mip collection starts: serialized offset plus properties, header and,
		' if present, the 12 inline bytes. For example, 1000 + 200 + 16 + 12 = 1228.
		Dim totalSize = ExportObject.SerializedData.Offset
		totalSize += MyBase.GetCalculatedLocalDataSize(profile)
		totalSize += _header.GetCalculatedLocalDataSize(profile)
		If Not profile.Texture2D.HasSizeAndFormatAsProperties Then
			totalSize += 12
		End If
		Return totalSize
	End Function

	Private Function GetPropertiesEndOffset() As Long
		' The property block is the base class's local data, so it ends this many bytes after the
		' serialized offset.
		Return ExportObject.SerializedData.Offset + MyBase.GetCalculatedLocalDataSize(_package.Profile)
	End Function
#End Region

	''' <summary>
	''' A plain holder that GetTextureInfo fills and hands to the DDS validation.
	''' </summary>
	Private Class TextureInfo
		Implements ITextureInfo

		Public Property SizeX As UInteger Implements ITextureInfo.SizeX
		Public Property SizeY As UInteger Implements ITextureInfo.SizeY
		Public Property MipCount As Integer Implements ITextureInfo.MipCount
		Public Property PixelFormat As UPixelFormat Implements ITextureInfo.PixelFormat
		Public Property PixelFormatName As String Implements ITextureInfo.PixelFormatName
		Public Property IsUITexture As Boolean Implements ITextureInfo.IsUITexture
	End Class
End Class
End Namespace
