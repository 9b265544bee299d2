Imports UPK.Utils.Installations

''' <summary>
''' Job "start" (MainViewModel.InitializeAsync): 002's Utils.GameProfiles loads the data files shipped with it,
''' validates each profile, and lists one that fails validation without stopping the start.
''' </summary>
Public Class GameProfileTests

    <Fact>
    Public Sub StartLoadsTheShippedDataFiles()
        Dim invalidProfiles = ExplorerCalls.Start()

        Assert.Empty(invalidProfiles)
        Assert.Equal({".upk"}, UPK.Explorer.Utils.GameProfiles.PackageExtensions.Values)
        Assert.NotNull(UPK.Explorer.Utils.GameProfiles.ObjectDescriptors.GetDescriptor("Texture2D"))
        Dim folder = TestPackages.NewFolder()
        TestPackages.Sample().Write(Path.Combine(folder, "A.upk"))
        System.IO.File.WriteAllBytes(Path.Combine(folder, "B.txt"), {})
        Dim game = Assert.Single(UPK.Explorer.Utils.GameProfiles.DetectGame(New DirectoryInfo(folder), False, False))
        Assert.Equal("Dishonored", game.DisplayName)
        Assert.Equal({801US, 30US}, {game.PackageFileVersion, game.PackageLicenseeVersion})
        Assert.Equal(UPK.Utils.GameProfiles.Platforms.PC, game.Platform)
        Assert.Equal({"Dunwall City Trials", "The Knife of Dunwall", "The Brigmore Witches"}, game.DLCs.Select(Function(x) x.DisplayName))
        Assert.Equal({0, 5000, 6000, 7000}, game.SortedCustomTFCStartIndices)
        Assert.Equal("Dishonored.xml", game.FileInfo.Name)
        ' GameManager.Initialize: the extensions decide which files count as packages.
        Assert.Equal({"A.upk"}, GameManager.GetPackageFiles(New DirectoryInfo(folder)).Select(Function(x) x.Name))
    End Sub

    <Fact>
    Public Sub InvalidProfileIsListedNotFatal()
        Dim root = ExplorerCalls.CopyDataFiles()
        ' A DLC sharing the game's TFC mapping file name fails validation; the file sits in a subfolder.
        Dim profile = System.IO.File.ReadAllText(Path.Combine(root, "GameProfiles", "Dishonored.xml"))
        Directory.CreateDirectory(Path.Combine(root, "GameProfiles", "More"))
        System.IO.File.WriteAllText(Path.Combine(root, "GameProfiles", "More", "Broken.xml"), profile.Replace("DLC05_DunwallCityTrials", "Dishonored"))
        ' Id remapping files share the folders and the extension but are not profiles.
        Directory.CreateDirectory(Path.Combine(root, "GameProfiles", "IdRemappings"))
        System.IO.File.WriteAllText(Path.Combine(root, "GameProfiles", "IdRemappings", "Dishonored.IdRemappings.xml"), "<IdRemapping />")

        Dim invalidProfiles = ExplorerCalls.Start(root)

        Assert.Equal("Broken.xml", Assert.Single(invalidProfiles).Key)
        Assert.StartsWith("The following game components share the same TFCMapping filename:", invalidProfiles("Broken.xml"))
        Dim file = TestPackages.Sample().Write(Path.Combine(TestPackages.NewFolder(), "Sample.upk"))
        Assert.Equal("Dishonored.xml", Assert.Single(UPK.Explorer.Utils.GameProfiles.GetGames(file, file.Directory, True, False)).FileInfo.Name)
    End Sub
End Class
