Imports UPK.Utils.Compressions
Imports UPK.Utils.ExternalStorages
Imports UPK.Utils.GameProfiles
Imports UPK.Utils.Packages

''' <summary>
''' Job "open a package" (MainViewModel.OpenFileCommand): the profile is detected from the file's versions,
''' the package is loaded as LoadPackage does, and the editor's tables and object tree read back.
''' </summary>
Public Class OpenPackageTests

    Public Sub New()
        ExplorerCalls.Start()
    End Sub

    <Theory>
    <InlineData(CompressionFlag.None)>
    <InlineData(CompressionFlag.ZLIB)>
    <InlineData(CompressionFlag.LZO)>
    <InlineData(CompressionFlag.LZ4)>
    Public Sub OpenFileShowsTablesAndObjectTree(flag As CompressionFlag)
        Dim file = TestPackages.Sample().Write(Path.Combine(TestPackages.NewFolder(), "Sample.upk"), flag)

        Dim editor = ExplorerCalls.OpenFile(file)
        Dim adapter = editor.Package
        Dim tree = editor.ObjectCollection

        Assert.Equal("Dishonored", Assert.Single(UPK.Explorer.Utils.GameProfiles.GetGames(file, file.Directory, True, False)).DisplayName)
        Assert.False(adapter.GameProfile.IsUnknownGame)
        Assert.Equal(flag, adapter.CompressionFlag)
        Assert.Contains("Mat1", adapter.Names.Names)
        Assert.Contains(adapter.ObjectImports, Function(x) x.Name.ToString() = "Material" AndAlso x.TypeName.ToString() = "Class")
        Assert.Equal({"Group1", "Group1\Mat1", "Thing"}, adapter.ObjectExports.Select(Function(x) x.GroupPath))
        Assert.Equal({"Package", "Material", "ObjectRedirector"}, adapter.ObjectExports.Select(Function(x) x.ClassName))
        ' The object tree: roots show, Mat1 hangs under Group1 and shows once Group1 is expanded.
        Assert.Equal({"Group1", "Thing"}, tree.Items.Select(Function(x) x.Name))
        tree.Items.First().ExpandCommand.Execute(Nothing)
        Assert.Equal({"Group1", "Mat1", "Thing"}, tree.Items.Select(Function(x) x.Name))

        Dim material = adapter.GetObject(adapter.ObjectExports(1))
        Assert.Equal({"Count=3", "Scale=1.5", "Kind=Stone"}, material.ObjectProperties.Select(Function(x) $"{x.Name}={x.ValueString}"))
    End Sub

    <Fact>
    Public Sub FileThatIsNotAPackageIsRefused()
        Dim fileName = Path.Combine(TestPackages.NewFolder(), "NotAPackage.upk")
        System.IO.File.WriteAllBytes(fileName, {1, 2, 3, 4, 5, 6, 7, 8, 9, 10, 11, 12})
        Dim file As New FileInfo(fileName)

        Dim thrown = Assert.Throws(Of InvalidPackageSignatureException)(Function() UPK.Explorer.Utils.GameProfiles.GetGames(file, file.Directory, True, False))
        Assert.Contains("04030201", thrown.Message)
        ' In a folder, such a file yields no game instead.
        Assert.Empty(UPK.Explorer.Utils.GameProfiles.GetGames(file, file.Directory, False, False))
    End Sub

    ''' <summary>Oodle here; LZX, the other codec without a managed implementation, in OpenGameTests.</summary>
    <Fact>
    Public Sub NativeCompressionIsNotSupported()
        Dim file = TestPackages.Sample().Write(Path.Combine(TestPackages.NewFolder(), "Native.upk"), CompressionFlag.Oodle)

        ' The stand-in's NotSupportedException reaches the view model wrapped by Compressor.Decompress.
        Dim thrown = Assert.Throws(Of InvalidOperationException)(Function() ExplorerCalls.OpenFile(file))
        Assert.StartsWith("Error during Oodle decompression", thrown.Message)
        Assert.Contains("is not available", thrown.Message)
    End Sub

    <Fact>
    Public Sub UnknownVersionsGetAGenericProfile()
        Dim builder As New TestPackageBuilder(868, 0)
        builder.AddExport("ObjectRedirector", "Thing", New Byte(7) {})
        Dim file = builder.Write(Path.Combine(TestPackages.NewFolder(), "Other.upk"))

        Dim candidates = UPK.Explorer.Utils.GameProfiles.GetGames(file, file.Directory, True, False)
        Dim adapter = ExplorerCalls.OpenFile(file).Package

        ' One generic profile per little-endian platform.
        Assert.Equal({"PC", "PS4", "Switch"}, candidates.Select(Function(x) x.Platform.ToString()))
        Assert.All(candidates, Sub(x) Assert.True(x.IsUnknownGame))
        Assert.Equal("Unknown game v868.0", adapter.GameProfile.DisplayName)
        Assert.Equal("Thing", adapter.ObjectExports.Single().ObjectName.ToString())
    End Sub
End Class
