' Loads per-folder settings and copies TFC files for texture packs. The three Get readers each
' look for a known export file among the given files and fall back to a built-in default when it
' is absent. GetTFCFolders groups the TFC-using texture entries by their package folder's TFC path
' and picks the main-game or DLC mapping directory as the source. CopyTFCs then finds the smallest
' index offset at which every source file can sit in the destination without replacing a different
' file, copies the missing files and reports that offset.
Imports UPK.Utils.GameProfiles
Imports UPK.Utils.IO
Imports UPK.Utils.ObjectDescriptors

Namespace TexturePacks
	Public Class TFCManager
		Public Shared Function GetPackageExtensions(folderFiles As IEnumerable(Of System.IO.FileInfo)) As PackageExtensions
			' Matching uses the file name only, so if several files share the export name the
			' first in enumeration order wins.
			Dim profilesFile = folderFiles.FirstOrDefault(Function(x) x.Name = PackageExtensions.ExportFileName)

			If profilesFile Is Nothing Then
				Return PackageExtensions.CreateDefault()
			End If

			Return PackageExtensions.FromXmlFile(profilesFile.FullName)
		End Function

		Public Shared Function GetObjectDescriptors(folderFiles As IEnumerable(Of System.IO.FileInfo)) As ObjectDescriptors.ObjectDescriptors
			Dim objectDescriptorsFile = folderFiles.FirstOrDefault(Function(x) x.Name = ObjectDescriptors.ObjectDescriptors.ExportFileName)

			If objectDescriptorsFile Is Nothing Then
				Return ObjectDescriptors.ObjectDescriptors.CreateDefault()
			End If

			Return ObjectDescriptors.ObjectDescriptors.FromXmlFile(objectDescriptorsFile.FullName)
		End Function

		''' <summary>
		''' Without a profile file the built-in default profile is returned and no id remappings are
		''' loaded; with one, remappings are read from a sibling file when it exists.
		''' </summary>
		Public Shared Function GetGameProfile(folderFiles As IEnumerable(Of System.IO.FileInfo)) As GameProfiles.IGame
			Dim gameFile = folderFiles.FirstOrDefault(Function(x) x.Name = Game.ExportFileName)
			Dim gameProfile As Game = Nothing

			If gameFile Is Nothing Then
				gameProfile = Game.CreateDishonoredPC()
			Else
				gameProfile = Game.FromXmlFile(gameFile)

				Dim gameName = System.IO.Path.GetFileNameWithoutExtension(gameFile.Name)
				' For example, a profile file named Game.xml yields gameName Game, so the
				' remappings are looked for as Game plus IdRemappingsFileSuffix in the same
				' directory.
				Dim remappingsFilePath = System.IO.Path.Combine(gameFile.Directory.FullName, $"{gameName}{UConstants.IdRemappingsFileSuffix}")
				Dim remappingsFile = New System.IO.FileInfo(remappingsFilePath)

				' if no remappings are present create a default instance
				' allowing to share the common game profile file without having to create copies for all modes
				If Not remappingsFile.Exists Then
					gameProfile.LoadIdRemappings(New GameProfiles.IdRemappings.GameRemapping())
				Else
					Dim remappings = GameProfiles.IdRemappings.GameRemapping.FromXmlFile(remappingsFile.FullName)
					gameProfile.LoadIdRemappings(remappings)
				End If

			End If

			Return gameProfile
		End Function

		''' <summary>
		''' Only entries with HasTFC are grouped. The first package folder the profile returns for
		''' an entry's TFC index decides its group, keyed by that folder's TFCPath, and the entry
		''' that creates a group fixes its source directory: the DLC mapping's directory for DLC
		''' components, else the main game mapping's.
		''' </summary>
		Public Shared Function GetTFCFolders(mainGameMapping As System.IO.FileInfo, dlcMapping As System.IO.FileInfo, game As GameProfiles.IGame, textureEntries As IEnumerable(Of FTextureEntry)) As IEnumerable(Of TFCFolderInstance)
			Dim dict As New Dictionary(Of String, TFCFolderInstance)

			For Each tEntry In textureEntries.Where(Function(x) x.HasTFC).ToArray()
				Dim packageFolder = game.GetPackageFolders(tEntry.TFCIndex).FirstOrDefault()
				' Every TFC-using entry must have its index covered by a package folder in the
				' game profile, or the whole grouping fails.
				If packageFolder Is Nothing Then Throw New InvalidOperationException($"No package folder matches found in GameProfile.xml for custom TFC index {tEntry.TFCIndex}")

				If Not dict.ContainsKey(packageFolder.TFCPath) Then
					Dim sourcePath As String = Nothing
					If packageFolder.GameComponent.IsDLC Then
						sourcePath = dlcMapping.DirectoryName
					Else
						sourcePath = mainGameMapping.DirectoryName
					End If

					dict.Add(packageFolder.TFCPath, New TFCFolderInstance(sourcePath, packageFolder.TFCPath))
				End If

				dict(packageFolder.TFCPath).AddTextureEntry(tEntry)
			Next

			' Input without any TFC-using entries yields an empty collection.
			Return dict.Values
		End Function

		''' <summary>
		''' Needs at least one TFC-using entry, since First, Min and Max throw on an empty sequence,
		''' and treats every entry as sharing the first entry's TFCName.
		''' </summary>
		Public Shared Function CopyTFCs(textureEntries As IEnumerable(Of FTextureEntry), sourcePath As String, destinationPath As String) As TFCCopyResult
			Dim tfcIndexOffset = 0
			Dim copiedTFCs As New List(Of System.IO.FileInfo)

			Dim tEntries = textureEntries.Where(Function(x) x.HasTFC).ToArray()

			Dim tfcName = tEntries.First().TFCName
			Dim minIndex = tEntries.Min(Function(x) x.TFCIndex)
			Dim maxIndex = tEntries.Max(Function(x) x.TFCIndex)

			Dim tfcIndicesAvailable = False
			' Example: entries use indices 3 to 5 and the destination holds a different Name_4
			' file. Offset 0 fails at index 4, so offset 1 checks destination slots 4, 5 and 6
			' against sources 3, 4 and 5, and so on until every slot is missing or identical to
			' its source.
			Do

				'check if indices are available
				For currIndex = minIndex To maxIndex
					' Every index from min to max is checked, including ones no entry uses, so
					' each must exist in the source folder or CanCopy throws.
					Dim src = GetFileInfo(sourcePath, tfcName, currIndex)
					Dim dst = GetFileInfo(destinationPath, tfcName, currIndex + tfcIndexOffset)
					tfcIndicesAvailable = CanCopy(src, dst)
					' Stops at the first conflicting index; the Do loop then retries the whole
					' range with the next offset.
					If Not tfcIndicesAvailable Then Exit For
				Next

				'if we can't use indices then add offset and try again
				If Not tfcIndicesAvailable Then tfcIndexOffset += 1

			Loop Until tfcIndicesAvailable

			'copy files
			For currIndex = minIndex To maxIndex
				Dim src = GetFileInfo(sourcePath, tfcName, currIndex)
				Dim dst = GetFileInfo(destinationPath, tfcName, currIndex + tfcIndexOffset)

				'check if destination file already exists and if it's identical (same modified time, same length)
				'if not: throw
				'if yes: don't copy

				If dst.Exists Then
					Dim sameTime = src.LastWriteTimeUtc = dst.LastWriteTimeUtc
					Dim sameLength = src.Length = dst.Length

					If Not sameTime OrElse Not sameLength Then Throw New InvalidOperationException($"{dst.FullName} and {src.FullName} are not identical files")

					Continue For
				End If

				'else copy file
				System.IO.File.Copy(src.FullName, dst.FullName)
				' Only newly copied files are reported; identical files already in place are
				' skipped and left out of CopiedTFCs.
				copiedTFCs.Add(dst)
			Next

			' ShiftOffset is how far every entry's TFC index must move to reference the copied
			' files.
			Return New TFCCopyResult With {.ShiftOffset = tfcIndexOffset, .CopiedTFCs = copiedTFCs}
		End Function

		''' <summary>
		''' A destination slot is usable when it is missing or matches the source in UTC last-write
		''' time and length; file contents are not compared. A missing source throws rather than
		''' being skipped.
		''' </summary>
		Private Shared Function CanCopy(source As System.IO.FileInfo, destination As System.IO.FileInfo) As Boolean
			If Not source.Exists Then Throw New InvalidOperationException($"{source.FullName} not found.")

			If Not destination.Exists Then Return True

			Dim sameTime = source.LastWriteTimeUtc = destination.LastWriteTimeUtc
			Dim sameLength = source.Length = destination.Length

			Return sameTime AndAlso sameLength
		End Function

		Private Shared Function GetFileInfo(folderPath As String, tfcName As String, tfcIndex As Integer) As System.IO.FileInfo
			' Builds folder, then tfcName, underscore, index and TFCExtension; for example tfcName
			' Textures with index 2 gives Textures_2 plus the extension.
			Dim tfcPath = System.IO.Path.Combine(folderPath, $"{tfcName}_{tfcIndex}{UConstants.TFCExtension}")
			Return New System.IO.FileInfo(tfcPath)
		End Function
	End Class
End Namespace
