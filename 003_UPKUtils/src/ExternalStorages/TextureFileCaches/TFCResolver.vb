' Finds the texture cache file a package names and keeps one TFC object per resolved location, so
' repeated lookups share it. GetTFC first checks its cache for the package's own folder, then, for
' DLC packages, every game package folder. Only after that does it probe the disk in the same
' order, primary path before secondary path, and registers what it finds. If nothing turns up, it
' returns the game's default cache if there is one; otherwise it returns Nothing or throws, as the
' caller's flag asks.
Imports UPK.Utils.GameProfiles
Imports UPK.Utils.IO

Namespace ExternalStorages.TextureFileCaches
Public Class TFCResolver
    Implements ITFCResolver

    ''' <summary>
    ''' Extensions are tried in this order, and the first file that exists wins.
    ''' </summary>
    Private ReadOnly _tfcExtensions As IEnumerable(Of String) = New String() {UConstants.TFCExtension, UConstants.USDXExtension}

    ''' <summary>
    ''' Cache of created TFC objects keyed by GetTFCKey; for example, TFCPath "CookedPC" and name
    ''' "Textures" give the key "CookedPC" joined to "Textures" with the platform separator.
    ''' </summary>
    Private ReadOnly _files As Dictionary(Of String, TFC) = New Dictionary(Of String, TFC)
    Private ReadOnly _rootGameDirectory As System.IO.DirectoryInfo
    Private ReadOnly _game As IGame
    ''' <summary>
    ''' Stays Nothing when the game declares no default cache; GetTFC uses it only as its last
    ''' fallback.
    ''' </summary>
    Private ReadOnly _defaultTFC As TFC

    Public Sub New(rootGameDirectory As System.IO.DirectoryInfo, game As IGame)
        If rootGameDirectory Is Nothing Then
            Throw New ArgumentNullException("rootGameDirectory")
        End If
        If game Is Nothing Then
            Throw New ArgumentNullException("game")
        End If

        _rootGameDirectory = rootGameDirectory
        _game = game

        ' The default cache is kept apart from _files, so the cache lookups never return it.
        If Not game.HasDefaultTFC Then
            Return
        End If

        Dim unusedInfo = New System.IO.FileInfo(System.IO.Path.Combine(rootGameDirectory.FullName, game.DefaultTFC))

        _defaultTFC = New TFC(unusedInfo, game)
    End Sub

    Public Function GetTFC(packageFolder As IPackageFolder, tfcName As String, offset As Long, throwIfNotFound As Boolean) As ITFC Implements ITFCResolver.GetTFC
        If _game Is Nothing Then
            Throw New InvalidOperationException("TFC repository folder not initialized")
        End If

        Dim unusedTFC = TryGetInstance(packageFolder, tfcName)
        ' DLC packages may refer to caches held by other components, so every game package folder
        ' is also searched, stopping at the first hit.
        If unusedTFC Is Nothing AndAlso packageFolder.GameComponent.IsDLC Then
            For Each unusedFolder In _game.PackageFolders
                unusedTFC = TryGetInstance(unusedFolder, tfcName)
                If unusedTFC IsNot Nothing Then
                    Exit For
                End If
            Next
        End If

        If unusedTFC IsNot Nothing Then
            Return unusedTFC
        End If

        Dim unusedInfo As System.IO.FileInfo = Nothing
        unusedInfo = GetFileInfo(packageFolder, True, tfcName)
        ' The primary path is kept for the error message even if the secondary path is tried
        ' later.
        Dim unusedPrimaryInfo = unusedInfo
        If unusedInfo.Exists Then
            unusedTFC = CreateAndRegisterInstance(unusedInfo, packageFolder, True, tfcName)
        End If

        ' The secondary cache folder is probed only when the package folder declares one.
        If unusedTFC Is Nothing AndAlso packageFolder.HasDedicatedTFC2Folder Then
            unusedInfo = GetFileInfo(packageFolder, False, tfcName)
            If unusedInfo.Exists Then
                unusedTFC = CreateAndRegisterInstance(unusedInfo, packageFolder, False, tfcName)
            End If
        End If

        If unusedTFC Is Nothing AndAlso packageFolder.GameComponent.IsDLC Then
            For Each unusedFolder In _game.PackageFolders
                Dim unusedExtraInfo = GetFileInfo(unusedFolder, True, tfcName)
                If unusedExtraInfo.Exists Then
                    unusedTFC = CreateAndRegisterInstance(unusedExtraInfo, unusedFolder, True, tfcName)
                    Exit For
                End If

                If Not unusedFolder.HasDedicatedTFC2Folder Then
                    Continue For
                End If

                unusedExtraInfo = GetFileInfo(unusedFolder, False, tfcName)
                If Not unusedExtraInfo.Exists Then
                    Continue For
                End If

                unusedTFC = CreateAndRegisterInstance(unusedExtraInfo, unusedFolder, False, tfcName)
                Exit For
            Next
        End If

        ' Fallback when neither the package's folders nor, for DLC, any game folder holds the
        ' named file.
        If unusedTFC Is Nothing AndAlso _defaultTFC IsNot Nothing Then
            unusedTFC = _defaultTFC
        End If

        ' With throwIfNotFound False the caller receives Nothing instead of an exception.
        If unusedTFC Is Nothing AndAlso throwIfNotFound Then
            Throw New System.IO.FileNotFoundException(
                $"{tfcName}{UConstants.TFCExtension} cannot be found in:" + System.Environment.NewLine +
                unusedPrimaryInfo.DirectoryName + System.Environment.NewLine +
                $"TFC Offset: {offset}")
        End If

        Return unusedTFC
    End Function

    ''' <summary>
    ''' Adds the new instance to _files. Dictionary.Add rejects a key that is already present, and
    ''' GetTFC avoids that by calling TryGetInstance for the same folders and name before it probes
    ''' the disk.
    ''' </summary>
    Private Function CreateAndRegisterInstance(fileInfo As System.IO.FileInfo, packageFolder As IPackageFolder,
                                               isPrimary As Boolean, fileName As String) As TFC
        ' The TFC is tied to the folder's game component, not to the resolver's game.
        Dim unusedTFC = New TFC(fileInfo, packageFolder.GameComponent)
        Dim unusedKey = GetTFCKey(packageFolder, isPrimary, fileName)
        _files.Add(unusedKey, unusedTFC)

        Return unusedTFC
    End Function

    ''' <summary>
    ''' Looks up the primary key first, and the secondary key only if the folder has a dedicated
    ''' second folder; returns Nothing on a miss.
    ''' </summary>
    Private Function TryGetInstance(packageFolder As IPackageFolder, fileName As String) As TFC
        Dim unusedBase As TFC = Nothing
        Dim unusedKey = GetTFCKey(packageFolder, True, fileName)

        If _files.ContainsKey(unusedKey) Then
            unusedBase = _files(unusedKey)
        ElseIf packageFolder.HasDedicatedTFC2Folder Then
            unusedKey = GetTFCKey(packageFolder, False, fileName)
            If _files.ContainsKey(unusedKey) Then
                unusedBase = _files(unusedKey)
            End If
        End If

        Return unusedBase
    End Function

    Private Function GetFileInfo(packageFolder As IPackageFolder, isPrimary As Boolean, fileName As String) As System.IO.FileInfo
        If isPrimary Then
            Return GetFileInfo(_rootGameDirectory, packageFolder.TFCPath, fileName)
        End If

        Return GetFileInfo(_rootGameDirectory, packageFolder.TFCPath2, fileName)
    End Function

    ''' <summary>
    ''' Returns the first existing file among the extensions. If none exists, it still returns the
    ''' path with TFCExtension, which does not exist, so callers must test Exists.
    ''' </summary>
    Private Function GetFileInfo(gameDir As System.IO.DirectoryInfo, tfcPath As String, fileName As String) As System.IO.FileInfo
        Dim unusedResult As System.IO.FileInfo = Nothing
        For Each fileExtension In _tfcExtensions
            unusedResult = GetFileInfo(gameDir, tfcPath, fileName, fileExtension)
            If unusedResult.Exists Then
                Exit For
            End If

            unusedResult = Nothing
        Next

        If unusedResult Is Nothing Then
            unusedResult = GetFileInfo(gameDir, tfcPath, fileName, UConstants.TFCExtension)
        End If

        Return unusedResult
    End Function

    Private Function GetFileInfo(gameDir As System.IO.DirectoryInfo, tfcPath As String, fileName As String,
                                 fileExtension As String) As System.IO.FileInfo
        Return New System.IO.FileInfo(System.IO.Path.Combine(_rootGameDirectory.FullName, tfcPath,
                                                             $"{fileName}{fileExtension}"))
    End Function

    ''' <summary>
    ''' The key leaves out the extension, so a file found under either extension maps to the same
    ''' entry.
    ''' </summary>
    Private Shared Function GetTFCKey(packageFolder As IPackageFolder, isPrimary As Boolean, fileName As String) As String
        If isPrimary Then
            Return System.IO.Path.Combine(packageFolder.TFCPath, fileName)
        End If

        Return System.IO.Path.Combine(packageFolder.TFCPath2, fileName)
    End Function

End Class
End Namespace
