Imports UPK.Explorer
Imports UPK.Explorer.Utils
Imports UPK.Utils.Adapters
Imports UPK.Utils.Adapters.Objects.Textures
Imports UPK.Utils.Compressions
Imports UPK.Utils.ExternalStorages
Imports UPK.Utils.GameProfiles
Imports UPK.Utils.Images.Converters
Imports UPK.Utils.Installations
Imports UPK.Utils.Packages

''' <summary>
''' Jobs "scan a folder" (OpenFolderTestCommand -> DebugPackages.ScanPackage, one row per package and scan type)
''' and "debug scan of one package" (OpenFileCommand with IsDebug), through 002's DebugPackages and Stats.
''' </summary>
Public Class FolderScanTests

    ''' <summary>
    ''' ExplorerCalls.Start runs the start job before each test, so the game profiles and object
    ''' descriptors that the scans look up are already loaded.
    ''' </summary>
    Public Sub New()
        ExplorerCalls.Start()
    End Sub

    ''' <summary>
    ''' There is one case per scan type, and each expected text is the row of Meshes.upk. The Tables
    ''' case fills {0} with the builder's name count, because that row reports how many names the
    ''' written package holds.
    ''' </summary>
    <Theory>
    <InlineData("Tables", "OK: {0} names, 5 imports, 5 exports")>
    <InlineData("Textures", "OK: 1/1 supported texture(s)")>
    <InlineData("Materials", "OK: 2 valid material(s), including 1 without any names/object references")>
    <InlineData("MaterialInstanceConstants", "OK: No material instance constant")>
    <InlineData("StaticMeshes", "OK: 1/1 supported static mesh(es)")>
    <InlineData("SkeletalMeshes", "OK: 1/1 supported skeletal mesh(es)")>
    Public Sub ScanFolderReportsOneRowPerPackage(scanType As String, expected As String)
        Dim folder = TestPackages.NewFolder()
        Dim builder As New TestPackageBuilder()
        Dim texture = builder.AddTexture("Wood_D", UPixelFormat.PF_DXT1, TestTextures.SeededMips(UPixelFormat.PF_DXT1, 16, 8, 1, 3))
        ' M_Wood references the Wood_D texture and M_Plain references nothing, which is why the
        ' Materials scan reports 2 valid materials with 1 of them lacking names or object
        ' references.
        Dim materials = {builder.AddExport("Material", "M_Wood", builder.MaterialData({texture})), builder.AddExport("Material", "M_Plain", builder.MaterialData({}))}
        builder.AddStaticMesh("Crate", TestMeshes.Geometry(), materials)
        builder.AddSkeletalMesh("Hand", TestMeshes.Geometry(), materials)
        builder.Write(Path.Combine(folder, "Meshes.upk"))
        ' This file has the package extension but text content, and sits in a subfolder. It is
        ' found only because the listing below is asked to recurse (True), and it becomes the
        ' second row.
        Directory.CreateDirectory(Path.Combine(folder, "Sub"))
        System.IO.File.WriteAllText(Path.Combine(folder, "Sub", "Readme.upk"), "not a package")

        Dim root As New DirectoryInfo(folder)
        ' Each file is scanned on its own with the chosen scan type on PC. The rows keep
        ' GetPackageFiles' order, so the root package comes before Sub\Readme.upk.
        Dim rows = GameManager.GetPackageFiles(root, True).Select(Function(x) DebugPackages.ScanPackage(root, x, [Enum].Parse(Of ScanPackageType)(scanType), Platforms.PC)).Select(Function(x) $"{x.Status}: {x.Message}").ToArray()

        Assert.Equal(String.Format(expected, builder.Names.Count), rows(0))
        ' The bad file is reported as Ignored instead of throwing, so one unreadable file does not
        ' stop the folder scan.
        Assert.StartsWith("Ignored: Not a UE3 package file: Invalid package signature", rows(1))
    End Sub

    ''' <summary>The debug scan of one package (OpenFileCommand with IsDebug): every texture read at its data offset, then the statistics printed.</summary>
    <Fact>
    Public Sub DebugScanReadsEveryTexture()
        Dim builder = TestPackages.Sample()
        ' These three DXT5 textures are the only ones the statistics count, as the asserted "3
        ' texture(s)" shows.
        For Each name In {"Sign", "Wall", "Door"}
            builder.AddTexture(name, UPixelFormat.PF_DXT5, TestTextures.SeededMips(UPixelFormat.PF_DXT5, 16, 8, 2, 7))
        Next
        Dim file = builder.Write(Path.Combine(TestPackages.NewFolder(), "Debug.upk"), CompressionFlag.LZO)
        ' The first matching game profile gives both the package folder and the platform used for
        ' reading the header.
        Dim selectedProfile = UPK.Explorer.Utils.GameProfiles.GetGames(file, file.Directory, True, False).First()
        Dim resolver As New ExternalStorageResolver(file.Directory, selectedProfile)
        Dim packageFolder = selectedProfile.CreateDefaultPackageFolder()
        Dim stats As New Stats()
        UPK.Utils.Debug.CurrentDebugLevel.Value = UPK.Utils.Debug.DebugLevel.None
        ' DebugPackages.ScanPackage(file, stats, ...): its Catch shows a MessageBox, so it cannot load here; its calls.
        Dim package = UPKPackage.GetPackage(file, packageFolder)
        package.ReadHeader(packageFolder.GameComponent.Game.Platform, CompressionFlag.LZX)
        Dim adapter = New PackageAdapter(package, UPK.Explorer.Utils.GameProfiles.ObjectDescriptors, packageFolder.GameComponent.Game)
        For Each texture In adapter.GetTextures()
            ' Each texture is read from a reader placed at its export's serialized data offset.
            ' Using disposes that reader before the next texture is read.
            Using reader = package.CreateDataReader(texture.ExportObject.SerializedData.Offset)
                texture.Read(reader, package.Profile)
            End Using
        Next
        ' Registration comes after every texture has been read, so the statistics see the read
        ' texture data, such as the format and where it is stored.
        stats.RegisterPackage(adapter, resolver)

        Dim printed As New StringWriter()
        ' Console.Out is saved, swapped only around Print and then put back, so the captured text
        ' holds just the printed statistics and later output goes to the real console.
        Dim consoleOut = Console.Out
        Console.SetOut(printed)
        stats.Print()
        Console.SetOut(consoleOut)

        ' The textures stored in the package count under "No TFC".
        Assert.Equal({"3 texture(s), 3 unique id(s)", "No TFC: 3 texture(s)", "PF_DXT5: 3 texture(s)"}, printed.ToString().Split(Environment.NewLine, StringSplitOptions.RemoveEmptyEntries))
    End Sub
End Class
