' Holds the shared logic for placing texture mips into TFC archives; subclasses supply the archive
' name and the handling of a key that is already stored. RegisterMips reuses the archive that
' holds the key, else writes into the first archive with room, else opens a new archive numbered
' from the package folder's custom start index.
Imports UPK.Utils.GameProfiles
Imports UPK.Utils.PackageProfiles

Namespace TexturePacks.TFCs

	Public MustInherit Class TFCFactoryInstanceBase
		Implements ITFCFactory

		Private ReadOnly _archives As New List(Of TFCArchive)
		''' <summary>
		''' Holds the last archive index used per TFC path. It is seeded one below
		''' CustomTFCStartIndex, so a start index of 10 is stored as 9 and the first new archive
		''' gets 10.
		''' </summary>
		Private _currentArchiveIndices As New Dictionary(Of String, Integer)

		Protected MustOverride ReadOnly Property TFCName As String

		Protected MustOverride Function UpdateArchiveMips(archive As TFCArchive, key As String, mips As IEnumerable(Of Images.IMipmap)) As IEnumerable(Of TFCMipData)

		Public Function RegisterMips(key As String, tfcDDSMips As IEnumerable(Of ITFCDDSFileMip), outputDir As System.IO.DirectoryInfo, packageFolder As IPackageFolder, profile As IPackageProfile) As TFCRegisterResult Implements ITFCFactory.RegisterMips
			RegisterPackageFolder(packageFolder)

			Dim mips As IEnumerable(Of TFCMipData) = Nothing

			'find matching tfc archive by key so we don't have to write the mips more than once
			Dim archive = _archives.FirstOrDefault(Function(x) x.Contains(key))
			If archive Is Nothing Then
				'else find archive with sufficient size OR create new archive
				Dim size = tfcDDSMips.Sum(Function(x) x.GetDataSizeOnDisk(profile))
				' Any existing archive with room is accepted, whichever package folder created it.
				archive = _archives.FirstOrDefault(Function(x) x.CanWrite(size))
				If archive Is Nothing Then
					_currentArchiveIndices(packageFolder.TFCPath) += 1
					archive = New TFCArchive(TFCName, _currentArchiveIndices(packageFolder.TFCPath), outputDir)
					_archives.Add(archive)
				End If

				mips = archive.WriteMips(key, tfcDDSMips, profile)
			Else
				' The key is already written, so the subclass decides whether to reuse the stored
				' mips or throw.
				mips = UpdateArchiveMips(archive, key, tfcDDSMips)
			End If

			Return New TFCRegisterResult With {.Name = archive.Name, .Index = archive.Index, .Mips = mips}
		End Function

		Private Sub RegisterPackageFolder(packageFolder As IPackageFolder)
			If _currentArchiveIndices.ContainsKey(packageFolder.TFCPath) Then Exit Sub

			_currentArchiveIndices.Add(packageFolder.TFCPath, packageFolder.CustomTFCStartIndex - 1)
		End Sub

	End Class

End Namespace
