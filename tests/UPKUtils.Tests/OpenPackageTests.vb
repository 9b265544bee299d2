Imports UPK.Utils.Adapters
Imports UPK.Utils.Compressions
Imports UPK.Utils.ExternalStorages
Imports UPK.Utils.GameProfiles
Imports UPK.Utils.Packages

''' <summary>
''' Job "open a package" (MainViewModel.OpenFileCommand): the profile is detected from the file's versions,
''' the package is loaded as LoadPackage does, and the editor's tables and object tree read back.
''' </summary>
Public Class OpenPackageTests

    ''' <summary>The calls of OpenFileCommandExecuteAsync up to the editor, in their order.</summary>
    Friend Shared Function OpenFile(calls As ExplorerCalls, file As FileInfo) As IPackageAdapter
        ' With several candidates the user picks one (SelectGameAsync); the first is taken here.
        Dim selectedProfile = calls.GetGames(file, file.Directory, True, False).First()
        Dim resolver As New ExternalStorageResolver(file.Directory, selectedProfile)
        Dim packageFolder = selectedProfile.CreateDefaultPackageFolder()
        selectedProfile = packageFolder.GameComponent.Game
        Return calls.LoadPackage(file, packageFolder, resolver, selectedProfile)
    End Function

    <Theory>
    <InlineData(CompressionFlag.None)>
    <InlineData(CompressionFlag.ZLIB)>
    <InlineData(CompressionFlag.LZO)>
    <InlineData(CompressionFlag.LZ4)>
    Public Sub OpenFileShowsTablesAndObjectTree(flag As CompressionFlag)
        Dim calls = ExplorerCalls.Started()
        Dim file = TestPackages.Sample().Write(Path.Combine(TestPackages.NewFolder(), "Sample.upk"), flag)

        Dim adapter = OpenFile(calls, file)

        Assert.Equal("Dishonored", Assert.Single(calls.GetGames(file, file.Directory, True, False)).DisplayName)
        Assert.False(adapter.GameProfile.IsUnknownGame)
        Assert.Equal(flag, adapter.CompressionFlag)
        Assert.Contains("Mat1", adapter.Names.Names)
        Assert.Contains(adapter.ObjectImports, Function(x) x.Name.ToString() = "Material" AndAlso x.TypeName.ToString() = "Class")
        Assert.Equal({"Group1", "Group1\Mat1", "Thing"}, adapter.ObjectExports.Select(Function(x) x.GroupPath))
        Assert.Equal({"Package", "Material", "ObjectRedirector"}, adapter.ObjectExports.Select(Function(x) x.ClassName))
        ' The object tree: roots have no group, Mat1 hangs under export 0.
        Assert.Equal({"Group1", "Thing"}, adapter.ObjectExports.Where(Function(x) x.Group.IsNull).Select(Function(x) x.ObjectName.ToString()))
        Assert.Equal(0, adapter.ObjectExports(1).Group.Index)

        Dim material = adapter.GetObject(adapter.ObjectExports(1))
        Assert.Equal({"Count=3", "Scale=1.5", "Kind=Stone"}, material.ObjectProperties.Select(Function(x) $"{x.Name}={x.ValueString}"))
    End Sub

    <Fact>
    Public Sub FileThatIsNotAPackageIsRefused()
        Dim calls = ExplorerCalls.Started()
        Dim fileName = Path.Combine(TestPackages.NewFolder(), "NotAPackage.upk")
        System.IO.File.WriteAllBytes(fileName, {1, 2, 3, 4, 5, 6, 7, 8, 9, 10, 11, 12})
        Dim file As New FileInfo(fileName)

        Dim thrown = Assert.Throws(Of InvalidPackageSignatureException)(Function() calls.GetGames(file, file.Directory, True, False))
        Assert.Contains("04030201", thrown.Message)
        ' In a folder, such a file yields no game instead.
        Assert.Empty(calls.GetGames(file, file.Directory, False, False))
    End Sub

    ''' <summary>Oodle here; LZX, the other codec without a managed implementation, in OpenGameTests.</summary>
    <Fact>
    Public Sub NativeCompressionIsNotSupported()
        Dim calls = ExplorerCalls.Started()
        Dim file = TestPackages.Sample().Write(Path.Combine(TestPackages.NewFolder(), "Native.upk"), CompressionFlag.Oodle)

        ' The stand-in's NotSupportedException reaches the view model wrapped by Compressor.Decompress.
        Dim thrown = Assert.Throws(Of InvalidOperationException)(Function() OpenFile(calls, file))
        Assert.StartsWith("Error during Oodle decompression", thrown.Message)
        Assert.Contains("is not available", thrown.Message)
    End Sub

    <Fact>
    Public Sub UnknownVersionsGetAGenericProfile()
        Dim calls = ExplorerCalls.Started()
        Dim builder As New TestPackageBuilder(868, 0)
        builder.AddExport("ObjectRedirector", "Thing", New Byte(7) {})
        Dim file = builder.Write(Path.Combine(TestPackages.NewFolder(), "Other.upk"))

        Dim candidates = calls.GetGames(file, file.Directory, True, False)
        Dim adapter = OpenFile(calls, file)

        ' One generic profile per little-endian platform.
        Assert.Equal({"PC", "PS4", "Switch"}, candidates.Select(Function(x) x.Platform.ToString()))
        Assert.All(candidates, Sub(x) Assert.True(x.IsUnknownGame))
        Assert.Equal("Unknown game v868.0", adapter.GameProfile.DisplayName)
        Assert.Equal("Thing", adapter.ObjectExports.Single().ObjectName.ToString())
    End Sub
End Class
