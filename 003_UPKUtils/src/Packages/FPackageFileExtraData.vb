' Handles the optional block that follows the compression chunk definitions in a package summary.
' The block holds a run of raw bytes, a package name, and two tables of FExtraTableEntry records,
' and each part is present only when the profile's Summary settings ask for it. ReadData and
' WriteData walk the same parts in the same order, and GetCalculatedLocalDataSize adds up those
' same parts. After reading, GetBulkDataStorage picks one chunk of a bulk data table entry.
' GetPSFStorage builds a storage over a file beside the package, using the PSF table loaded by
' ReadData.
Imports UPK.Utils.Compressions
Imports UPK.Utils.Core
Imports UPK.Utils.Data.PSF
Imports UPK.Utils.IO
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.PackageProfiles

Namespace Packages
	Public Class FPackageFileExtraData
		Inherits FileDataBase

		''' <summary>
		''' Kept only so WriteData can emit it again. Its length is the profile's
		''' UnknownByteCount_AfterCompressionChunkDefinitions, and it stays Nothing when that count
		''' is zero.
		''' </summary>
		Private _unknownData As Byte()
		Private _packageName As FString

		''' <summary>
		''' Each table stays Nothing unless its profile flag was set during ReadData. GetDataStorage
		''' throws if it is handed a table that is still Nothing.
		''' </summary>
		Private _psfTable As TArray(Of FExtraTableEntry)
		Private _bulkDataTable As TArray(Of FExtraTableEntry)

		Public Sub New()
		End Sub

		''' <summary>
		''' The unknown run is counted from the profile's byte count, not from _unknownData's
		''' length. Each optional part supplies its own size under the same profile flags that gate
		''' reading and writing.
		''' </summary>
		Public Overrides Function GetCalculatedLocalDataSize(profile As IPackageProfile) As Long
			Dim length As Long = 0

			length += profile.Summary.UnknownByteCount_AfterCompressionChunkDefinitions

			If profile.Summary.HasPackageName Then
				length += _packageName.GetCalculatedLocalDataSize(profile)
			End If

			If profile.Summary.HasPSFTable Then
				length += _psfTable.GetCalculatedLocalDataSize(profile)
			End If

			If profile.Summary.HasBulkDataTable Then
				length += _bulkDataTable.GetCalculatedLocalDataSize(profile)
			End If

			Return length
		End Function

		Public Sub Print(profile As IPackageProfile)
			If profile.Summary.HasPackageName Then
			End If

			If profile.Summary.HasPSFTable Then
				For Each fileDependency As FExtraTableEntry In _psfTable.Items
					fileDependency.Print()
				Next fileDependency
			End If

			If profile.Summary.HasBulkDataTable Then
				For Each fileDependency As FExtraTableEntry In _bulkDataTable.Items
					fileDependency.Print()
				Next fileDependency
			End If
		End Sub

		''' <summary>
		''' Delegates to GetDataStorage with the bulk data table. It throws
		''' InvalidOperationException if the table was not read, the id is absent, or the index is
		''' too large.
		''' </summary>
		Public Function GetBulkDataStorage(id As ULong, index As Integer, profile As IPackageProfile) As IBulkDataStorage
			Return GetDataStorage(_bulkDataTable, id, index, "bulk data", profile)
		End Function

		''' <summary>
		''' Returns Nothing when the profile has no PSF table. Otherwise the storage file is the
		''' package's full path with its extension replaced by UConstants.PSFExtension, so Map.upk
		''' in some folder maps to Map plus that extension in the same folder.
		''' </summary>
		Public Function GetPSFStorage(packageFileInfo As System.IO.FileInfo, profile As IPackageProfile) As IPSFStorage
			Dim storage As IPSFStorage = Nothing
			If profile.Summary.HasPSFTable Then
				Dim storageFileInfo As New System.IO.FileInfo(System.IO.Path.ChangeExtension(packageFileInfo.FullName, UConstants.PSFExtension))
				storage = New PSFStorage(storageFileInfo, _psfTable.Items, profile)
			End If
			Return storage
		End Function

		''' <summary>
		''' Each part is read straight after the previous one, so these profile flags must match the
		''' ones the file was written with. An unsupported profile throws before any byte is
		''' consumed.
		''' </summary>
		Protected Overrides Sub ReadData(reader As IUBinaryReader, profile As IPackageProfile)
			If Not profile.Summary.IsSupported Then Throw New NotSupportedException(profile.Summary.UnsupportedProfileMessage)

			If profile.Summary.UnknownByteCount_AfterCompressionChunkDefinitions > 0 Then
				_unknownData = reader.ReadBytes(profile.Summary.UnknownByteCount_AfterCompressionChunkDefinitions)
			End If

			If profile.Summary.HasPackageName Then
				_packageName = New FString()
				_packageName.Read(reader, profile)
			End If

			If profile.Summary.HasPSFTable Then
				_psfTable = New TArray(Of FExtraTableEntry)()
				_psfTable.Read(reader, profile)
			End If

			If profile.Summary.HasBulkDataTable Then
				_bulkDataTable = New TArray(Of FExtraTableEntry)()
				_bulkDataTable.Read(reader, profile)
			End If
		End Sub

		''' <summary>
		''' Mirrors ReadData part for part. Parts that were not read are still Nothing, so the same
		''' profile must be used for reading and writing.
		''' </summary>
		Protected Overrides Sub WriteData(writer As IUBinaryWriter, profile As IPackageProfile)
			If Not profile.Summary.IsSupported Then Throw New NotSupportedException(profile.Summary.UnsupportedProfileMessage)

			If profile.Summary.UnknownByteCount_AfterCompressionChunkDefinitions > 0 Then
				writer.WriteBytes(_unknownData)
			End If

			If profile.Summary.HasPackageName Then
				_packageName.Write(writer, profile)
			End If

			If profile.Summary.HasPSFTable Then
				_psfTable.Write(writer, profile)
			End If

			If profile.Summary.HasBulkDataTable Then
				_bulkDataTable.Write(writer, profile)
			End If
		End Sub

		''' <summary>
		''' The entry is the first one whose Id matches, so later entries that share that id are
		''' never returned. The chunk's CompressionFlag is overwritten on every call with the
		''' entry's raw UInt32 flag, mapped through the profile. The chunk object itself is returned
		''' as the IBulkDataStorage.
		''' </summary>
		Public Function GetDataStorage(table As TArray(Of FExtraTableEntry), id As ULong, index As Integer, storageTypeName As String, profile As IPackageProfile) As IBulkDataStorage
			Dim storage As IBulkDataStorage

			If table Is Nothing Then Throw New InvalidOperationException($"{storageTypeName} table not loaded")

			Dim tableEntry As FExtraTableEntry = table.Items.FirstOrDefault(Function(x) x.Id = id)

			If tableEntry Is Nothing Then Throw New InvalidOperationException($"No {storageTypeName} entry found for id {id}")
			If index >= tableEntry.Chunks.Count Then Throw New InvalidOperationException($"Invalid index {index} for {storageTypeName} entry with id {id}")

			Dim tableEntryChunk As FExtraTableEntryChunk = tableEntry.Chunks.Items(index)
			tableEntryChunk.CompressionFlag = CompressionFlags.GetCompressionFlag(tableEntry.CompressionFlagUInt32, profile)

			storage = tableEntryChunk
			Return storage
		End Function

	End Class
End Namespace
