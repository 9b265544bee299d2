' Loads the package extension and object descriptor XML files and every game profile XML under a
' GameProfiles folder of the current directory. It validates each profile's components, package
' folders and TFC settings, and keeps only the profiles that pass in a shared list. Detection
' reads a package's id and matches its file version, licensee version and platform against that
' list, adding generic profiles when asked or when nothing matches. Initialize must run first,
' because GetGames throws InvalidOperationException until it has finished.
Imports UPK.Utils
Imports UPK.Utils.GameProfiles
Imports UPK.Utils.Installations
Imports UPK.Utils.ObjectDescriptors
Imports UPK.Utils.Packages
Imports System.IO

Namespace Utils
    Public Class GameProfiles
        ''' <summary>
        ''' Set only after Initialize has loaded every profile file; GetGames refuses to run while
        ''' it is False.
        ''' </summary>
        Private Shared _isInitialized As Boolean
        Private Shared _packageExtensions As UPK.Utils.GameProfiles.PackageExtensions
        Private Shared _objectDescriptors As UPK.Utils.ObjectDescriptors.ObjectDescriptors
        ''' <summary>
        ''' Holds only the profiles that passed ValidateProfile, and is cleared at the start of each
        ''' Initialize call.
        ''' </summary>
        Private Shared _gameProfiles As New List(Of IGame)

        Public Shared ReadOnly Property PackageExtensions As UPK.Utils.GameProfiles.PackageExtensions
            Get
                Return _packageExtensions
            End Get
        End Property

        Public Shared ReadOnly Property ObjectDescriptors As UPK.Utils.ObjectDescriptors.ObjectDescriptors
            Get
                Return _objectDescriptors
            End Get
        End Property

        ''' <summary>
        ''' Returns the rejected profiles as file name to error text; an empty dictionary means
        ''' every profile loaded.
        ''' </summary>
        Public Shared Function Initialize() As IReadOnlyDictionary(Of String, String)
            Dim invalidProfiles As New Dictionary(Of String, String)
            _gameProfiles.Clear()

            Dim rootFolder As String = Directory.GetCurrentDirectory
            _packageExtensions = UPK.Utils.GameProfiles.PackageExtensions.FromXmlFile(Path.Combine(rootFolder, UPK.Utils.GameProfiles.PackageExtensions.ExportFileName))
            _objectDescriptors = UPK.Utils.ObjectDescriptors.ObjectDescriptors.FromXmlFile(Path.Combine(rootFolder, "ObjectDescriptors.xml"))
            For Each profileFile In GetRecursiveGameProfiles(New DirectoryInfo(Path.Combine(rootFolder, "GameProfiles")))
                Dim profile = Game.FromXmlFile(profileFile)
                ' Runs before ValidateProfile, so the checks work on the profile after its own
                ' initialization.
                profile.Initialize(profile)

                Dim errorLog = ValidateProfile(profile)
                If Not String.IsNullOrEmpty(errorLog) Then
                    ' Keys are bare file names, so two invalid profiles with the same name in
                    ' different subfolders have their error texts joined under one key.
                    If invalidProfiles.ContainsKey(profileFile.Name) Then
                        invalidProfiles(profileFile.Name) &= errorLog
                    Else
                        invalidProfiles.Add(profileFile.Name, errorLog)
                    End If
                Else
                    _gameProfiles.Add(profile)
                End If
            Next

            _isInitialized = True
            Return invalidProfiles
        End Function

        ''' <summary>
        ''' Walks depth-first, adding the current folder's profiles before those of each subfolder
        ''' in the order GetDirectories returns them.
        ''' </summary>
        Private Shared Function GetRecursiveGameProfiles(dir As DirectoryInfo) As IEnumerable(Of FileInfo)
            Dim profiles As New List(Of FileInfo)
            Dim files = GetGameProfiles(dir)
            If files.Any Then
                profiles.AddRange(files)
            End If

            For Each sub_dir In dir.GetDirectories
                Dim subFiles = GetRecursiveGameProfiles(sub_dir)
                If subFiles.Any Then
                    profiles.AddRange(subFiles)
                End If
            Next

            Return profiles
        End Function

        Private Shared Function GetGameProfiles(dir As DirectoryInfo) As IEnumerable(Of FileInfo)
            Dim files = dir.GetFiles()
            ' Id remapping files also end in .xml and are skipped here; the extension test is
            ' case-sensitive, so a file ending in ".XML" is not loaded.
            Return files.Where(Function(x) x.Extension = ".xml" AndAlso Not x.Name.EndsWith(UConstants.IdRemappingsFileSuffix)).ToArray
        End Function

        ''' <summary>
        ''' Searches depth-first and stops at the first package file whose games list is not empty.
        ''' rootDirectory keeps the starting folder through the recursion, so generic profiles are
        ''' built from every package path under it. Returns an empty sequence when nothing is found.
        ''' </summary>
        Public Shared Function DetectGame(dir As DirectoryInfo, isSingleFile As Boolean, addGeneratedProfile As Boolean, Optional rootDirectory As DirectoryInfo = Nothing) As IEnumerable(Of IGame)
            If rootDirectory Is Nothing Then rootDirectory = dir

            Dim detectedGames As IEnumerable(Of IGame) = {}
            Dim files = GameManager.GetPackageFiles(dir, False)
            If files.Any Then
                For Each file In files
                    ' When isSingleFile is False, a file with a bad signature yields an empty
                    ' result and the loop moves on to the next file.
                    detectedGames = GetGames(file, rootDirectory, isSingleFile, addGeneratedProfile)
                    If detectedGames.Any Then Exit For
                Next
            End If

            If Not detectedGames.Any Then
                For Each d As DirectoryInfo In dir.GetDirectories
                    detectedGames = DetectGame(d, isSingleFile, addGeneratedProfile, rootDirectory)
                    If detectedGames.Any Then Exit For
                Next
            End If

            Return detectedGames
        End Function

        Public Shared Function GetGames(packageFile As FileInfo, rootDirectory As DirectoryInfo, isSingleFile As Boolean, addGeneratedProfile As Boolean) As IEnumerable(Of IGame)
            If Not _isInitialized Then
                Throw New InvalidOperationException("Game profile repository not initialized")
            End If

            Dim matches As IEnumerable(Of IGame) = {}
            Try
                Dim packageId = UPKPackage.ReadPackageId(packageFile)
                ' One endianness can stand for several platforms, and a profile matches if its
                ' platform is any of them.
                Dim platforms = PlatformFeatures.GetPlatforms(packageId.Signature.Endianness)
                matches = _gameProfiles.Where(Function(x)
                                                  Return x.PackageFileVersion = packageId.FileVersion AndAlso
                                                      x.PackageLicenseeVersion = packageId.LicenseeVersion AndAlso
                                                      platforms.Contains(x.Platform)
                                              End Function).ToArray
                ' Adds one generic profile per candidate platform. For example, with two candidate
                ' platforms, one matching profile and addGeneratedProfile set, the result holds
                ' three entries.
                If Not matches.Any OrElse addGeneratedProfile Then
                    Dim allFolders = GameManager.GetAllPackagePaths(rootDirectory, rootDirectory)
                    For Each p In platforms
                        matches = matches.Append(Game.CreateGenericProfile(packageId.FileVersion,
                                                                           packageId.LicenseeVersion,
                                                                           p.ToString,
                                                                           allFolders)).ToArray
                    Next
                End If
            Catch ex As InvalidPackageSignatureException
                ' A single-file caller gets the signature error. Otherwise it is swallowed, and
                ' matches stays empty if the id could not be read.
                If isSingleFile Then Throw
            End Try

            Return matches
        End Function

        ''' <summary>
        ''' Returns an empty string for a valid profile. Otherwise it returns one line per problem,
        ''' each followed by its indented folder or component lines, and a trailing newline so texts
        ''' joined in Initialize stay apart.
        ''' </summary>
        Private Shared Function ValidateProfile(profile As IGame) As String
            Dim errorLog = ""

            ' The main game is checked alongside its DLCs as one set of components.
            Dim allComponents As IEnumerable(Of IGameComponent) = {profile}
            If profile.DLCs.Any Then
                allComponents = allComponents.Concat(profile.DLCs).ToArray
            End If

            ' Each component must have its own TFCMapping file name; components that share one are
            ' listed together.
            For Each tfcMapping In allComponents.Select(Function(x) x.TFCMappingFileName).Distinct.ToArray
                Dim components = allComponents.Where(Function(x) x.TFCMappingFileName = tfcMapping).ToArray
                If components.Count > 1 Then
                    errorLog = AddLogLine(errorLog, "The following game components share the same TFCMapping filename:")

                    For Each cmp In components
                        errorLog = AddLogLine(errorLog, $"      {GetComponentLogName(cmp)}: '{cmp.TFCMappingFileName}'")
                    Next
                End If
            Next

            ' No two package folders in the profile may have the same root path.
            For Each root In profile.AllFolders.Select(Function(x) x.RootPath).Distinct.ToArray
                Dim folders = profile.AllFolders.Where(Function(x) x.RootPath = root)
                If folders.Count > 1 Then
                    errorLog = AddLogLine(errorLog, "The following package folders paths are duplicates:")

                    For Each folder In folders
                        errorLog = AddLogLine(errorLog, $"      {GetErrorLogPath(folder, Nothing)}")
                    Next
                End If
            Next

            'if 2 folders have the same path, they must either
            '  -use the same custom TFC start index
            '  -have the same parent folder because they are using the TFCFound property in the XML
            '  -not have the same parent folder, they have different GameComponents
            For Each tfcPath In profile.AllFolders.Select(Function(x) x.TFCPath).Distinct.ToArray
                Dim packageFolders = profile.AllFolders.Where(Function(x) x.TFCPath = tfcPath).ToArray
                For Each component In allComponents
                    ' Components are told apart by their TFCMapping file name, which the first
                    ' check requires to be unique.
                    Dim componentFolders = packageFolders.Where(Function(x) x.GameComponent.TFCMappingFileName = component.TFCMappingFileName).ToArray
                    ' For one TFC path and one component, every folder must use the same custom
                    ' start index.
                    If componentFolders.Select(Function(x) x.CustomTFCStartIndex).Distinct.ToArray.Count > 1 Then
                        errorLog = AddLogLine(errorLog, $"The following package folders using tfc path '{tfcPath}' for '{GetComponentLogName(component)}' have different custom TFC indices:")

                        For Each packageFolder In componentFolders
                            Dim indexLog = GetTFCIndexLog(packageFolder.CustomTFCStartIndex)
                            errorLog = AddLogLine(errorLog, $"      {GetErrorLogPath(packageFolder, indexLog)}")
                        Next
                    End If
                Next

                ' For one TFC path and one index, all folders must belong to a single component,
                ' so a DLC never shares TFC indices with the main game or with another DLC.
                For Each customTFCIndex In packageFolders.Select(Function(x) x.CustomTFCStartIndex).Distinct.ToArray
                    Dim indexFolders = packageFolders.Where(Function(x) x.CustomTFCStartIndex = customTFCIndex).ToArray
                    Dim componentTFCPaths = indexFolders.Select(Function(x) x.GameComponent.TFCMappingFileName).Distinct.ToArray
                    If componentTFCPaths.Count > 1 Then
                        errorLog = AddLogLine(errorLog, $"The following package folders using tfc path '{tfcPath}' are sharing the same TFC indices between main game and a DLC, or between DLCs:")

                        For Each componentTFCPath In componentTFCPaths
                            Dim sameFolders = indexFolders.Where(Function(x) x.GameComponent.TFCMappingFileName = componentTFCPath).ToArray
                            For Each folder In sameFolders
                                Dim indexLog = GetTFCIndexLog(customTFCIndex)
                                errorLog = AddLogLine(errorLog, $"      {GetErrorLogPath(folder, indexLog)}")
                            Next
                        Next
                    End If
                Next
            Next

            'if 2 settings have the index/path combination,
            'they must not use the same TFCMapping file.
            'Otherwise, they would use the same manifest/tfc even though the paths are different which is not allowed
            For Each tfcIndex In profile.SortedCustomTFCStartIndices
                Dim allTFCFolders = profile.AllFolders.Where(Function(x) x.CustomTFCStartIndex = tfcIndex)
                ' For example, if index 2 is used by folders with TFC paths A and B, every folder
                ' on both paths is listed under one error.
                Dim componentTFCPaths = allTFCFolders.Select(Function(x) x.TFCPath).Distinct.ToArray
                If componentTFCPaths.Count > 1 Then
                    errorLog = AddLogLine(errorLog, $"The following package folders have different tfc paths but use the same TFC index {tfcIndex}:")

                    For Each tfcPath In componentTFCPaths
                        Dim samePath = profile.AllFolders.Where(Function(x) x.TFCPath = tfcPath AndAlso x.CustomTFCStartIndex = tfcIndex).ToArray
                        For Each folder In samePath
                            errorLog = AddLogLine(errorLog, $"      {GetErrorLogPath(folder, Nothing)}")
                        Next
                    Next
                End If
            Next

            Dim recursivePathSuffix = UConstants.ReccursivePathSuffix
            ' A TFC path that ends in the recursive suffix is rejected outright.
            Dim tfcFoldersEndingWithRecursivePathSuffix = profile.AllFolders.Where(Function(x) x.TFCPath.EndsWith(recursivePathSuffix)).ToArray
            If tfcFoldersEndingWithRecursivePathSuffix.Any Then
                errorLog = AddLogLine(errorLog, $"The following package folders have a dedicated TFCPath that includes subfolders. This feature is not supported:")

                For Each folder In tfcFoldersEndingWithRecursivePathSuffix
                    Dim tfcpathLogLine = $", TFCPath={folder.TFCPath}"
                    errorLog = AddLogLine(errorLog, $"      {GetErrorLogPath(folder, tfcpathLogLine)}")
                Next
            End If

            Dim foldersWithSubPaths = profile.AllFolders.Where(Function(x) x.IncludeSubDirectories).ToArray
            For Each folder In foldersWithSubPaths
                ' A folder that includes its subdirectories must not have other configured folders
                ' beneath it, since they would be covered twice.
                Dim childFolders = profile.AllFolders.Where(Function(x) IsSubDirOf(folder.RootPath, x.RootPath)).ToArray
                If childFolders.Any Then
                    errorLog = AddLogLine(errorLog, $"The following package folders are already included in the package folder path '{folder.RootPath}\*':")

                    For Each childFolder In childFolders
                        errorLog = AddLogLine(errorLog, $"      {GetErrorLogPath(childFolder, Nothing)}")
                    Next
                End If
            Next

            ' Every folder that includes subdirectories must also declare a dedicated TFC folder.
            Dim foldersWithSubPathsWithoutDedicatedTFCPath = foldersWithSubPaths.Where(Function(x) Not x.HasDedicatedTFCFolder).ToArray
            If foldersWithSubPathsWithoutDedicatedTFCPath.Count > 0 Then
                errorLog = AddLogLine(errorLog, "The following package folders include sub directories but do not have a dedicated TFC path:")
                For Each folder In foldersWithSubPathsWithoutDedicatedTFCPath
                    errorLog = AddLogLine(errorLog, $"      {GetErrorLogPath(folder, Nothing)}")
                Next
            End If

            If Not String.IsNullOrEmpty(errorLog) Then errorLog &= Environment.NewLine

            Return errorLog
        End Function

        Private Shared Function IsSubDirOf(rootFolder As String, subFolder As String) As Boolean
            ' Both paths get a trailing backslash so that a sibling sharing a prefix is not taken
            ' for a child. For example, root "C:\A" with "C:\AB" gives "C:\AB\", which does not
            ' start with "C:\A\", so it returns False, while "C:\A\B" returns True. The comparison
            ' is case-sensitive and does not normalize the paths.
            Return rootFolder <> subFolder AndAlso $"{subFolder}\".StartsWith($"{rootFolder}\")
        End Function

        Private Shared Function GetTFCIndexLog(index As Integer) As String
            Return $" - TFC index {index}"
        End Function

        Private Shared Function AddLogLine(log As String, line As String) As String
            ' The newline goes only between lines, so the first line has no leading separator.
            If Not String.IsNullOrEmpty(log) Then log &= Environment.NewLine
            log &= line
            Return log
        End Function

        Private Shared Function GetComponentLogName(component As IGameComponent) As String
            If component.IsDLC Then
                Return $"DLC '{component.DisplayName}'"
            Else
                Return "Main game"
            End If
        End Function

        Private Shared Function GetErrorLogPath(folder As IPackageFolder, suffix As String) As String
            ' Stays Nothing for non-recursive folders, which the interpolation renders as empty
            ' text; recursive folders show the suffix after their path.
            Dim reccursivePathSuffix As String = Nothing
            If folder.IncludeSubDirectories Then reccursivePathSuffix = UConstants.ReccursivePathSuffix
            Return $"{GetComponentLogName(folder.GameComponent)}: Path={folder.RootPath}{reccursivePathSuffix}{suffix}"
        End Function
    End Class
End Namespace
