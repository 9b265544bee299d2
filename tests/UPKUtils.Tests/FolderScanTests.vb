Imports UPK.Utils.Adapters
Imports UPK.Utils.Adapters.Objects
Imports UPK.Utils.Adapters.Objects.Meshes
Imports UPK.Utils.Adapters.Objects.Textures
Imports UPK.Utils.Compressions
Imports UPK.Utils.GameProfiles
Imports UPK.Utils.Images.Converters
Imports UPK.Utils.Installations
Imports UPK.Utils.Packages

''' <summary>
''' Jobs "scan a folder" (OpenFolderTestCommand -> DebugPackages.ScanPackage, one row per package and scan type)
''' and "debug scan of one package", through the 003 calls DebugPackages makes.
''' </summary>
Public Class FolderScanTests

    ''' <summary>DebugPackages.ScanPackage(root, file, type, platform) giving "status: message" as the report row.</summary>
    Private Shared Function ScanPackage(calls As ExplorerCalls, upkFile As FileInfo, scanType As String, platform As Platforms) As String
        Dim packageFolder As IPackageFolder = Nothing
        Dim game As IGame = Nothing
        Try
            UPKPackage.ReadPackageId(upkFile)
            game = calls.GetGames(upkFile, upkFile.Directory, False, False).FirstOrDefault()
            If game IsNot Nothing Then packageFolder = game.CreateDefaultPackageFolder()
        Catch signatureError As InvalidPackageSignatureException
            Return $"Ignored: Not a UE3 package file: {signatureError.Message}"
        End Try

        Dim package = UPKPackage.GetPackage(upkFile, packageFolder)
        package.ReadHeader(platform, CompressionFlag.LZX)
        Dim adapter As IPackageAdapter = New PackageAdapter(package, calls.ObjectDescriptors, game)

        Select Case scanType
            Case "Tables"
                Return $"OK: {adapter.Names.Names.Count()} names, {adapter.ObjectImports.Count()} imports, {adapter.ObjectExports.Count()} exports"
            Case "Textures"
                Return LoadObjects(Function() adapter.GetTextures(), Sub(x) x.GetMipmaps(MipLoadMode.All, AccessMode.ReadOnly, True),
                                   Function(x) StorageTypes.SupportedStorageType.Contains(x.StorageType) AndAlso x.PixelFormat <> UPixelFormat.Undefined AndAlso x.PixelFormat <> UPixelFormat.NotSupported,
                                   Function(supported, total) Counted(supported, total, "texture", "s"))
            Case "Materials"
                Return LoadObjects(Function() adapter.GetMaterials(),
                                   Sub(x)
                                       x.GetObjectReferenceMap()
                                       x.GetUniqueTextureReferences()
                                       x.ValidateReferences()
                                   End Sub,
                                   Function(x) x.GetObjectReferenceMap().Count() > 0 OrElse x.GetUniqueTextureReferences().Count() > 0,
                                   Function(supported, total) Valid(supported, total, "material"))
            Case "MaterialInstanceConstants"
                Return LoadObjects(Function() adapter.GetMaterialInstanceConstants(),
                                   Sub(x)
                                       x.GetUniqueTextureReferences()
                                       x.GetNameAdapters()
                                       x.ValidateReferences()
                                   End Sub,
                                   Function(x) x.GetUniqueTextureReferences().Count() > 0 OrElse x.GetNameAdapters().Count() > 0 OrElse x.ExtraDataSize = 0,
                                   Function(supported, total) Valid(supported, total, "material instance constant"))
            Case "StaticMeshes"
                Return LoadObjects(Function() adapter.GetStaticMeshes(), Sub(x) CType(x, IMeshAdapter).GetLODs(), Function(x) CType(x, IMeshAdapter).GetLODs().Count() > 0,
                                   Function(supported, total) Counted(supported, total, "static mesh", "es"))
            Case Else
                Return LoadObjects(Function() adapter.GetSkeletalMeshes(), Sub(x) CType(x, IMeshAdapter).GetLODs(), Function(x) CType(x, IMeshAdapter).GetLODs().Count() > 0,
                                   Function(supported, total) Counted(supported, total, "skeletal mesh", "es"))
        End Select
    End Function

    ''' <summary>GetObjects + LoadObjects: every object is loaded before anything is counted.</summary>
    Private Shared Function LoadObjects(Of T As IObjectAdapter)(getValues As Func(Of IEnumerable(Of T)), load As Action(Of T), isSupported As Func(Of T, Boolean), getMessage As Func(Of Integer, Integer, String)) As String
        Dim values = getValues()
        For Each value In values
            load(value)
        Next
        Return $"OK: {getMessage(values.Count(isSupported), values.Count())}"
    End Function

    Private Shared Function Counted(supported As Integer, total As Integer, objectName As String, pluralSuffix As String) As String
        Return If(total = 0, $"No {objectName}", $"{supported}/{total} supported {objectName}({pluralSuffix})")
    End Function

    Private Shared Function Valid(supported As Integer, total As Integer, objectName As String) As String
        If total = 0 Then Return $"No {objectName}"
        Return $"{total} valid {objectName}(s)" & If(total > supported, $", including {total - supported} without any names/object references", "")
    End Function

    <Theory>
    <InlineData("Tables", "OK: {0} names, 5 imports, 5 exports")>
    <InlineData("Textures", "OK: 1/1 supported texture(s)")>
    <InlineData("Materials", "OK: 2 valid material(s), including 1 without any names/object references")>
    <InlineData("MaterialInstanceConstants", "OK: No material instance constant")>
    <InlineData("StaticMeshes", "OK: 1/1 supported static mesh(es)")>
    <InlineData("SkeletalMeshes", "OK: 1/1 supported skeletal mesh(es)")>
    Public Sub ScanFolderReportsOneRowPerPackage(scanType As String, expected As String)
        Dim calls = ExplorerCalls.Started()
        Dim folder = TestPackages.NewFolder()
        Dim builder As New TestPackageBuilder()
        Dim texture = builder.AddTexture("Wood_D", UPixelFormat.PF_DXT1, TestTextures.SeededMips(UPixelFormat.PF_DXT1, 16, 8, 1, 3))
        Dim materials = {builder.AddExport("Material", "M_Wood", builder.MaterialData({texture})), builder.AddExport("Material", "M_Plain", builder.MaterialData({}))}
        builder.AddStaticMesh("Crate", TestMeshes.Geometry(), materials)
        builder.AddSkeletalMesh("Hand", TestMeshes.Geometry(), materials)
        builder.Write(Path.Combine(folder, "Meshes.upk"))
        Directory.CreateDirectory(Path.Combine(folder, "Sub"))
        System.IO.File.WriteAllText(Path.Combine(folder, "Sub", "Readme.upk"), "not a package")

        Dim rows = GameManager.GetPackageFiles(New DirectoryInfo(folder), True).Select(Function(x) ScanPackage(calls, x, scanType, Platforms.PC)).ToArray()

        Assert.Equal(String.Format(expected, builder.Names.Count), rows(0))
        Assert.StartsWith("Ignored: Not a UE3 package file: Invalid package signature", rows(1))
    End Sub

    ''' <summary>The debug scan of one package (OpenFileCommand with IsDebug): every texture read at its data offset.</summary>
    <Fact>
    Public Sub DebugScanReadsEveryTexture()
        Dim calls = ExplorerCalls.Started()
        Dim builder = TestPackages.Sample()
        builder.AddTexture("Sign", UPixelFormat.PF_DXT5, TestTextures.SeededMips(UPixelFormat.PF_DXT5, 16, 8, 2, 7))
        Dim file = builder.Write(Path.Combine(TestPackages.NewFolder(), "Debug.upk"), CompressionFlag.LZO)
        Dim packageFolder = calls.GetGames(file, file.Directory, True, False).First().CreateDefaultPackageFolder()

        Dim package = UPKPackage.GetPackage(file, packageFolder)
        package.ReadHeader(packageFolder.GameComponent.Game.Platform, CompressionFlag.LZX)
        Dim adapter = New PackageAdapter(package, calls.ObjectDescriptors, packageFolder.GameComponent.Game)
        For Each texture In adapter.GetTextures()
            Using reader = package.CreateDataReader(texture.ExportObject.SerializedData.Offset)
                texture.Read(reader, package.Profile)
            End Using
        Next

        Dim read = adapter.GetTextures().Single()
        Assert.Equal("Sign", read.Id)
        Assert.Equal(UPixelFormat.PF_DXT5, read.PixelFormat)
    End Sub
End Class
