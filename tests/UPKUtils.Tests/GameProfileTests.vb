Imports UPK.Utils.Installations

''' <summary>
''' Job "start" (MainViewModel.InitializeAsync): the data files shipped with 002 load through the 003 readers,
''' each profile is validated, and one that fails validation is listed without stopping the start.
''' </summary>
Public Class GameProfileTests

    <Fact>
    Public Sub StartLoadsTheShippedDataFiles()
        Dim calls As New ExplorerCalls()

        Dim invalidProfiles = calls.Initialize(AppContext.BaseDirectory)

        Assert.Empty(invalidProfiles)
        Assert.Equal({".upk"}, calls.PackageExtensions.Values)
        Assert.NotNull(calls.ObjectDescriptors.GetDescriptor("Texture2D"))
        Dim game = Assert.Single(calls.Profiles)
        Assert.Equal("Dishonored", game.DisplayName)
        Assert.Equal({801US, 30US}, {game.PackageFileVersion, game.PackageLicenseeVersion})
        Assert.Equal(UPK.Utils.GameProfiles.Platforms.PC, game.Platform)
        Assert.Equal({"Dunwall City Trials", "The Knife of Dunwall", "The Brigmore Witches"}, game.DLCs.Select(Function(x) x.DisplayName))
        Assert.Equal({0, 5000, 6000, 7000}, game.SortedCustomTFCStartIndices)
        Assert.Equal("Dishonored.xml", game.FileInfo.Name)
        ' GameManager.Initialize: the extensions decide which files count as packages.
        Dim folder = TestPackages.NewFolder()
        System.IO.File.WriteAllBytes(Path.Combine(folder, "A.upk"), {})
        System.IO.File.WriteAllBytes(Path.Combine(folder, "B.txt"), {})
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
        Dim calls As New ExplorerCalls()

        Dim invalidProfiles = calls.Initialize(root)

        Assert.Equal("Broken.xml", Assert.Single(invalidProfiles).Key)
        Assert.StartsWith("The following game components share the same TFCMapping filename", invalidProfiles("Broken.xml"))
        Assert.Equal("Dishonored.xml", Assert.Single(calls.Profiles).FileInfo.Name)
    End Sub
End Class
