Imports UPK.Utils.Adapters
Imports UPK.Utils.ExternalStorages
Imports UPK.Utils.GameProfiles
Imports UPK.Utils.Installations
Imports UPK.Utils.ObjectDescriptors
Imports UPK.Utils.Packages

''' <summary>
''' The 003 calls of 002's Utils/GameProfiles.vb and MainViewModel.LoadPackage, in their order (002 is a
''' Windows program the tests cannot reference). Only the first rule of ValidateProfile is mirrored.
''' </summary>
Public Class ExplorerCalls
    Public Property PackageExtensions As PackageExtensions
    Public Property ObjectDescriptors As UPK.Utils.ObjectDescriptors.ObjectDescriptors
    Public ReadOnly Property Profiles As New List(Of IGame)

    ''' <summary>Utils.GameProfiles.Initialize + GameManager.Initialize, from rootFolder instead of the working folder.</summary>
    Public Function Initialize(rootFolder As String) As IReadOnlyDictionary(Of String, String)
        Dim invalidProfiles As New Dictionary(Of String, String)
        PackageExtensions = GameProfiles.PackageExtensions.FromXmlFile(Path.Combine(rootFolder, GameProfiles.PackageExtensions.ExportFileName))
        ObjectDescriptors = UPK.Utils.ObjectDescriptors.ObjectDescriptors.FromXmlFile(Path.Combine(rootFolder, "ObjectDescriptors.xml"))
        Dim files = New DirectoryInfo(Path.Combine(rootFolder, "GameProfiles")).GetFiles("*", SearchOption.AllDirectories)
        For Each profileFile In files.Where(Function(x) x.Extension = ".xml" AndAlso Not x.Name.EndsWith(UPK.Utils.UConstants.IdRemappingsFileSuffix))
            Dim profile = Game.FromXmlFile(profileFile)
            profile.Initialize(profile)
            Dim errorLog = ValidateProfile(profile)
            If errorLog <> "" Then invalidProfiles.Add(profileFile.Name, errorLog) Else Profiles.Add(profile)
        Next
        GameManager.Initialize(PackageExtensions.Values)
        Return invalidProfiles
    End Function

    Private Shared Function ValidateProfile(profile As IGame) As String
        Dim allComponents = {CType(profile, IGameComponent)}.Concat(profile.DLCs).ToArray()
        Dim sharing = allComponents.GroupBy(Function(x) x.TFCMappingFileName).Where(Function(x) x.Count() > 1).ToArray()
        Return If(sharing.Any, "The following game components share the same TFCMapping filename:", "")
    End Function

    Public Function GetGames(packageFile As FileInfo, rootDirectory As DirectoryInfo, isSingleFile As Boolean, addGeneratedProfile As Boolean) As IEnumerable(Of IGame)
        Dim matches As IEnumerable(Of IGame) = {}
        Try
            Dim packageId = UPKPackage.ReadPackageId(packageFile)
            Dim platforms = PlatformFeatures.GetPlatforms(packageId.Signature.Endianness)
            matches = Profiles.Where(Function(x) x.PackageFileVersion = packageId.FileVersion AndAlso x.PackageLicenseeVersion = packageId.LicenseeVersion AndAlso platforms.Contains(x.Platform)).ToArray()
            If Not matches.Any OrElse addGeneratedProfile Then
                Dim allFolders = GameManager.GetAllPackagePaths(rootDirectory, rootDirectory)
                For Each platform In platforms
                    matches = matches.Append(Game.CreateGenericProfile(packageId.FileVersion, packageId.LicenseeVersion, platform.ToString, allFolders)).ToArray()
                Next
            End If
        Catch signatureError As InvalidPackageSignatureException
            If isSingleFile Then Throw
        End Try
        Return matches
    End Function

    Public Function DetectGame(directory As DirectoryInfo, isSingleFile As Boolean, addGeneratedProfile As Boolean, Optional rootDirectory As DirectoryInfo = Nothing) As IEnumerable(Of IGame)
        If rootDirectory Is Nothing Then rootDirectory = directory
        Dim detectedGames As IEnumerable(Of IGame) = {}
        For Each file In GameManager.GetPackageFiles(directory, False)
            detectedGames = GetGames(file, rootDirectory, isSingleFile, addGeneratedProfile)
            If detectedGames.Any Then Return detectedGames
        Next
        For Each subDirectory In directory.GetDirectories
            detectedGames = DetectGame(subDirectory, isSingleFile, addGeneratedProfile, rootDirectory)
            If detectedGames.Any Then Exit For
        Next
        Return detectedGames
    End Function

    ''' <summary>MainViewModel.LoadPackage.</summary>
    Public Function LoadPackage(fileInfo As FileInfo, packageFolder As IPackageFolder, resolver As IExternalStorageResolver, gameProfile As IGame) As IPackageAdapter
        Dim loadedPackage = UPKPackage.GetPackage(fileInfo, packageFolder)
        loadedPackage.ReadHeader(gameProfile.Platform, gameProfile.LZXrecompression)
        Dim adapter = New PackageAdapter(loadedPackage, ObjectDescriptors, gameProfile)
        resolver.RegisterPackage(adapter)
        Return adapter
    End Function

    ''' <summary>A copy of the shipped data files in a new folder, for tests that add files next to them.</summary>
    Public Shared Function CopyDataFiles() As String
        Dim root = TestPackages.NewFolder()
        For Each file In {"PackageExtensions.xml", "ObjectDescriptors.xml", Path.Combine("GameProfiles", "Dishonored.xml")}
            Directory.CreateDirectory(Path.GetDirectoryName(Path.Combine(root, file)))
            System.IO.File.Copy(Path.Combine(AppContext.BaseDirectory, file), Path.Combine(root, file))
        Next
        Return root
    End Function

    ''' <summary>IdRemappingsManager.GetRemappingFileInfo: profile folder\IdRemappings\name.IdRemappings.xml.</summary>
    Public Shared Function GetRemappingFileInfo(gameProfileFileInfo As FileInfo) As FileInfo
        Dim name = Path.GetFileNameWithoutExtension(gameProfileFileInfo.Name) & UPK.Utils.UConstants.IdRemappingsFileSuffix
        Return New FileInfo(Path.Combine(gameProfileFileInfo.Directory.FullName, "IdRemappings", name))
    End Function

    ''' <summary>A started explorer over the data files shipped with 002 (copied next to the tests).</summary>
    Public Shared Function Started() As ExplorerCalls
        Dim calls As New ExplorerCalls()
        calls.Initialize(AppContext.BaseDirectory)
        Return calls
    End Function
End Class
