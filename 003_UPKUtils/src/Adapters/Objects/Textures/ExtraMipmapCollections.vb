' Holds a texture's optional extra mip sets (PVRTC, ATITC, a single Flash bulk block and ETC),
' which are read and written only after Enable has set the extra-mips flag. The profile given to
' the constructor decides which sets are present. ReadData and WriteData visit them in a fixed
' order: the PVRTC array, then the Flash max resolution, the ATITC array and the Flash bulk, then
' the ETC array. The offset methods walk the same sets to report, update or shift local data
' offsets. GetCalculatedLocalDataSize adds up their sizes, and ReadData also uses that total to
' skip data it has already loaded.
Imports System.IO
Imports UPK.Utils.BinaryExports
Imports UPK.Utils.Core
Imports UPK.Utils.IO
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.PackageProfiles

Namespace Adapters.Objects.Textures
	Public Class ExtraMipmapCollections
		Inherits FileDataBase

		' Fields
		Private ReadOnly _profile As IPackageProfile
		''' <summary>
		''' Stays Nothing until ReadData fills it, and the count and size properties report 0 while
		''' it is Nothing.
		''' </summary>
		Private _cachedPVRTCMips As TArray(Of FTexture2DMipMap)
		''' <summary>
		''' Read as an Int32 just before the ATITC array, and only when the profile has Flash mips.
		''' </summary>
		Private _cachedFlashMipsMaxResolution As Integer
		Private _cachedATITMipsSizeX As Integer
		Private _cachedATITMipsSizeY As Integer
		Private _cachedATITMips As TArray(Of FTexture2DMipMap)
		Private _cachedFlashMipsSizeX As Integer
		Private _cachedFlashMipsSizeY As Integer
		''' <summary>
		''' A single bulk block, not an array, read right after the ATITC array.
		''' </summary>
		Private _cachedFlashMip As FByteBulkData
		Private _cachedETCMips As TArray(Of FTexture2DMipMap)
		''' <summary>
		''' Only Enable sets this, and nothing clears it. While it is False, reading, writing, the
		''' offset methods and the size calculation all do nothing.
		''' </summary>
		Private _hasExtraMips As Boolean

		' Methods
		Public Sub New(profile As IPackageProfile)
			If profile Is Nothing Then
				Throw New ArgumentNullException("profile")
			End If

			_profile = profile
		End Sub


		' Properties
		Public ReadOnly Property HasExtraMips As Boolean
			Get
				Return _hasExtraMips
			End Get
		End Property

		''' <summary>
		''' Reports the profile's capability, not whether any PVRTC mips were actually read.
		''' </summary>
		Public ReadOnly Property HasCachedPVRTCMips As Boolean
			Get
				Return _profile.Texture2D.HasCachedPVRTCMips
			End Get
		End Property


		Public ReadOnly Property CachedPVRTCMipsCount As Integer
			Get
				Dim result As Integer
				If _cachedPVRTCMips Is Nothing Then
					result = 0
				Else
					result = _cachedPVRTCMips.Items.Count
				End If

				Return result
			End Get
		End Property


		''' <summary>
		''' Adds up each mip's on-disk local data size, so an array that was read but is empty gives
		''' 0, the same as one never read.
		''' </summary>
		Public ReadOnly Property CachedPVRTCMipsLocalDatasize As Long
			Get
				If _cachedPVRTCMips Is Nothing Then
					Return 0
				End If

				Return _cachedPVRTCMips.Items.Sum(Function(x) x.LocalDataSizeOnDisk)
			End Get
		End Property

		Public ReadOnly Property HasCachedFlashMips As Boolean
			Get
				Return _profile.Texture2D.HasCachedFlashMips
			End Get
		End Property

		''' <summary>
		''' Returns the Int32 read ahead of the ATITC array, or 0 until ReadData has run with Flash
		''' mips enabled.
		''' </summary>
		Public ReadOnly Property CachedFlagMipsMaxResolution As Integer
			Get
				Return _cachedFlashMipsMaxResolution
			End Get
		End Property

		Public ReadOnly Property CachedATITMipsCount As Integer
			Get
				Dim result As Integer
				If _cachedATITMips Is Nothing Then
					result = 0
				Else
					result = _cachedATITMips.Items.Count
				End If

				Return result
			End Get
		End Property

		Public ReadOnly Property CachedATITMipsLocalDatasize As Long
			Get
				If _cachedATITMips Is Nothing Then
					Return 0
				End If

				Return _cachedATITMips.Items.Sum(Function(x) x.LocalDataSizeOnDisk)
			End Get
		End Property

		''' <summary>
		''' Gives the on-disk local size of the single Flash bulk, or 0 when it was never read.
		''' </summary>
		Public ReadOnly Property CachedFlashMipLocalDataSize As Long
			Get
				If _cachedFlashMip Is Nothing Then
					Return 0
				End If

				Return _cachedFlashMip.LocalDataOnDiskSize
			End Get
		End Property

		Public ReadOnly Property HasCachedETCMips As Boolean
			Get
				Return _profile.Texture2D.HasCachedETCMips
			End Get
		End Property

		Public ReadOnly Property CachedETCMipsCount As Integer
			Get
				Dim result As Integer
				If _cachedETCMips Is Nothing Then
					result = 0
				Else
					result = _cachedETCMips.Items.Count
				End If

				Return result
			End Get
		End Property

		Public ReadOnly Property CachedETCMipsLocalDatasize As Long
			Get
				If _cachedETCMips Is Nothing Then
					Return 0
				End If

				Return _cachedETCMips.Items.Sum(Function(x) x.LocalDataSizeOnDisk)
			End Get
		End Property

		''' <summary>
		''' Checks the sets in read order (PVRTC, ATITC, Flash bulk, ETC) and returns True at the
		''' first mip that reports TFC use. Sets that were never read are skipped.
		''' </summary>
		Public ReadOnly Property UsesTFC As Boolean
			Get
				If _cachedPVRTCMips IsNot Nothing AndAlso _cachedPVRTCMips.Items.Any(Function(x) x.UsesTFC) Then
					Return True
				End If

				If _cachedATITMips IsNot Nothing AndAlso _cachedATITMips.Items.Any(Function(x) x.UsesTFC) Then
					Return True
				End If

				If _cachedFlashMip IsNot Nothing AndAlso _cachedFlashMip.UsesTFC Then
					Return True
				End If

				If _cachedETCMips IsNot Nothing AndAlso _cachedETCMips.Items.Any(Function(x) x.UsesTFC) Then
					Return True
				End If

				Return False
			End Get
		End Property


		' Methods
		Public Overrides Function GetLocalOffsetRecords(profile As IPackageProfile) As IEnumerable(Of ILocalOffsetRecord)
			' Collects records in the same order as ReadData. ATITC and the Flash bulk count only
			' when the constructor profile has Flash mips, while PVRTC and ETC count whenever they
			' were read.
			Dim records As New List(Of ILocalOffsetRecord)()
			If _hasExtraMips Then
				If _cachedPVRTCMips IsNot Nothing Then
					For Each mip As FTexture2DMipMap In _cachedPVRTCMips.Items
						records.AddRange(mip.GetLocalOffsetRecords(profile))
					Next
				End If
				If _profile.Texture2D.HasCachedFlashMips Then
					If _cachedATITMips IsNot Nothing Then
						For Each mip As FTexture2DMipMap In _cachedATITMips.Items
							records.AddRange(mip.GetLocalOffsetRecords(profile))
						Next
					End If
					If _cachedFlashMip IsNot Nothing Then
						records.AddRange(_cachedFlashMip.GetLocalOffsetRecords(profile))
					End If
				End If
				If _cachedETCMips IsNot Nothing Then
					For Each mip As FTexture2DMipMap In _cachedETCMips.Items
						records.AddRange(mip.GetLocalOffsetRecords(profile))
					Next
				End If
			End If
			Return records
		End Function

		''' <summary>
		''' Forwards increment, minOffset and package to every loaded mip and to the Flash bulk. It
		''' uses the same gating as GetLocalOffsetRecords, so nothing changes before Enable.
		''' </summary>
		Public Sub UpdateLocalOffsets(increment As Long, minOffset As Long?, package As IPackageAdapter)
			If _hasExtraMips Then
				If _cachedPVRTCMips IsNot Nothing Then
					For Each mip As FTexture2DMipMap In _cachedPVRTCMips.Items
						mip.UpdateLocalDataOffsets(increment, minOffset, package)
					Next
				End If
				If _profile.Texture2D.HasCachedFlashMips Then
					If _cachedATITMips IsNot Nothing Then

						For Each mip As FTexture2DMipMap In _cachedATITMips.Items
							mip.UpdateLocalDataOffsets(increment, minOffset, package)
						Next
					End If
					If _cachedFlashMip IsNot Nothing Then
						_cachedFlashMip.UpdateLocalDataOffsets(increment, minOffset, package)
					End If
				End If
				If _cachedETCMips IsNot Nothing Then
					For Each mip As FTexture2DMipMap In _cachedETCMips.Items
						mip.UpdateLocalDataOffsets(increment, minOffset, package)
					Next
				End If

			End If
		End Sub

		''' <summary>
		''' Applies the same shift to every loaded set under the same gating. This keeps the local
		''' offsets consistent with the records reported by GetLocalOffsetRecords.
		''' </summary>
		Public Overrides Sub ShiftLocalOffsets(increment As Long, profile As IPackageProfile)
			If _hasExtraMips Then
				If _cachedPVRTCMips IsNot Nothing Then
					For Each mip As FTexture2DMipMap In _cachedPVRTCMips.Items
						mip.ShiftLocalOffsets(increment, profile)
					Next
				End If
				If _profile.Texture2D.HasCachedFlashMips Then
					If _cachedATITMips IsNot Nothing Then
						For Each mip As FTexture2DMipMap In _cachedATITMips.Items
							mip.ShiftLocalOffsets(increment, profile)
						Next
					End If
					If _cachedFlashMip IsNot Nothing Then
						_cachedFlashMip.ShiftLocalOffsets(increment, profile)
					End If
				End If
				If _cachedETCMips IsNot Nothing Then
					For Each mip As FTexture2DMipMap In _cachedETCMips.Items
						mip.ShiftLocalOffsets(increment, profile)
					Next
				End If
			End If
		End Sub

		''' <summary>
		''' Gates each set on the profile argument, not the constructor profile. It returns 0 unless
		''' the object is loaded and Enable was called.
		''' </summary>
		Public Overrides Function GetCalculatedLocalDataSize(profile As IPackageProfile) As Long
			Dim localDataSize As Long
			If Me.IsLoaded AndAlso _hasExtraMips Then
				If profile.Texture2D.HasCachedPVRTCMips AndAlso _cachedPVRTCMips IsNot Nothing Then
					localDataSize = localDataSize + _cachedPVRTCMips.GetCalculatedLocalDataSize(profile)
				End If

				If profile.Texture2D.HasCachedFlashMips Then
					' These 4 bytes are the Int32 max resolution written before the ATITC array.
					' For example, with only Flash enabled, an ATITC array size of 40 and a Flash
					' bulk of 100 give 4 + 40 + 100 = 144.
					localDataSize = localDataSize + 4
					If _cachedATITMips IsNot Nothing Then
						localDataSize = localDataSize + _cachedATITMips.GetCalculatedLocalDataSize(profile)
					End If

					If _cachedFlashMip IsNot Nothing Then
						localDataSize = localDataSize + _cachedFlashMip.GetCalculatedLocalDataSize(profile)
					End If
				End If
				If profile.Texture2D.HasCachedETCMips AndAlso _cachedETCMips IsNot Nothing Then
					localDataSize = localDataSize + _cachedETCMips.GetCalculatedLocalDataSize(profile)
				End If
			End If
			Return localDataSize
		End Function

		''' <summary>
		''' Must be called before ReadData, or the extra mip sets are not parsed at all.
		''' </summary>
		Public Sub Enable()
			_hasExtraMips = True
		End Sub

#Region "IO"

		' Sub WriteData
		Protected Overrides Sub WriteData(writer As IUBinaryWriter, profile As IPackageProfile)
			' Writes in exactly the order ReadData reads. It expects each set enabled by the
			' profile to have been filled by an earlier ReadData.
			If _hasExtraMips Then
				'cached pvrtc mips
				If _profile.Texture2D.HasCachedPVRTCMips Then
					_cachedPVRTCMips.Write(writer, _profile)
				End If
				'cached flash mips
				If _profile.Texture2D.HasCachedFlashMips Then
					writer.WriteInt32(_cachedFlashMipsMaxResolution)
					_cachedATITMips.Write(writer, _profile)
					_cachedFlashMip.Write(writer, _profile)
				End If

				If _profile.Texture2D.HasCachedETCMips Then
					_cachedETCMips.Write(writer, _profile)
				End If
			End If
		End Sub

		' Sub ReadData
		''' <summary>
		''' Read ExtraMipsCollection's Data
		''' </summary>
		Protected Overrides Sub ReadData(reader As IUBinaryReader, profile As IPackageProfile)
			If _hasExtraMips Then
				If IsLoaded Then
					' When already loaded, skips forward by the computed size instead of parsing
					' again, so the reader still ends just past this block.
					reader.Seek(GetCalculatedLocalDataSize(profile), SeekOrigin.Current)
					Return
				End If
				'cached pvrtc mips
				If _profile.Texture2D.HasCachedPVRTCMips Then
					_cachedPVRTCMips = New TArray(Of FTexture2DMipMap)()
					' Each mip reads its header together with its local data, so the bytes are
					' held in memory for a later write.
					_cachedPVRTCMips.Read(reader, _profile, Sub(x, r, p) x.Read(r, p, FByteBulkDataLoadMode.HeaderWithLocalData), Nothing)
				End If

				If _profile.Texture2D.HasCachedFlashMips Then

					_cachedFlashMipsMaxResolution = reader.ReadInt32(IODataType.Any)
					_cachedATITMips = New TArray(Of FTexture2DMipMap)()
					_cachedATITMips.Read(reader, _profile, Sub(x, r, p) x.Read(r, p, FByteBulkDataLoadMode.HeaderWithLocalData), Nothing)
					_cachedFlashMip = New FByteBulkData()
					_cachedFlashMip.Read(reader, profile, FByteBulkDataLoadMode.HeaderWithLocalData)
				End If

				If _profile.Texture2D.HasCachedETCMips Then
					_cachedETCMips = New TArray(Of FTexture2DMipMap)()
					_cachedETCMips.Read(reader, _profile, Sub(x, r, p) x.Read(r, p, FByteBulkDataLoadMode.HeaderWithLocalData), Nothing)
				End If
			End If
		End Sub

#End Region

	End Class
End Namespace
