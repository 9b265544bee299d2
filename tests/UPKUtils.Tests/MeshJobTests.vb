Imports UPK.Utils.Adapters
Imports UPK.Utils.Adapters.Objects
Imports UPK.Utils.Adapters.Objects.Meshes
Imports UPK.Utils.Adapters.Updaters.Results
Imports UPK.Utils.Core
Imports UPK.Utils.Core.Meshes
Imports UPK.Utils.Core.Meshes.Skeletals
Imports UPK.Utils.ExternalStorages
Imports UPK.Utils.FBX
Imports UPK.Utils.Images.Converters
Imports UPK.Utils.Meshes

''' <summary>
''' The mesh jobs on the package of TestMeshes.Sample (static mesh Crate and skeletal mesh Hand on the
''' same geometry, sections on M_Wood and M_Stone): browse and view (MeshCollections, Meshes), export a
''' LOD to FBX (LODViewModelBase.ExportFBXCommand), import an FBX into a LOD and change materials (the
''' object editor's IMeshManager, Packages.Objects.MainViewModel), saved as Packages.MainViewModel.SaveCommand
''' saves the package copy.
''' </summary>
Public Class MeshJobTests

    Public Enum WeightChoice
        Normalize
        AssignToRoot
    End Enum

    Public Enum SkeletonChoice
        UpdateSkeleton
        MorphGeometry
    End Enum

#Region "The view models' calls"
    Private Shared Function Open(file As FileInfo, Optional ByRef resolver As ExternalStorageResolver = Nothing) As IPackageAdapter
        Dim calls = ExplorerCalls.Started()
        Dim profile = calls.GetGames(file, file.Directory, True, False).First()
        resolver = New ExternalStorageResolver(file.Directory, profile)
        Dim packageFolder = profile.CreateDefaultPackageFolder()
        Return calls.LoadPackage(file, packageFolder, resolver, packageFolder.GameComponent.Game)
    End Function

    Private Shared Function OpenSample(Optional builder As TestPackageBuilder = Nothing) As IPackageAdapter
        Return Open(If(builder, TestMeshes.Sample()).Write(Path.Combine(TestPackages.NewFolder(), "Meshes.upk")))
    End Function

    Private Shared Function GetMesh(package As IPackageAdapter, kind As String) As IMeshAdapter
        Return If(kind = "StaticMesh", DirectCast(package.GetStaticMeshes().Single(), IMeshAdapter), package.GetSkeletalMeshes().Single())
    End Function

    ''' <summary>
    ''' Packages.Objects.MainViewModel.ImportFBXAsync without its dialogs: the weight validation and
    ''' skeleton choices are given. Returns the weight validation (Nothing for a static mesh).
    ''' </summary>
    Private Shared Function ImportFBX(package As IPackageAdapter, mesh As IMeshAdapter, lod As IMeshLODAdapter, file As FileInfo,
                                      Optional weightChoice As WeightChoice = WeightChoice.Normalize,
                                      Optional skeletonChoice As SkeletonChoice = SkeletonChoice.UpdateSkeleton) As VertexWeightStat
        Dim fbx As New FBXFile()
        Dim geometry = fbx.Read(file).First()
        Dim meshBones = If(mesh.GetIndexedBones(), Array.Empty(Of IBone)())
        Dim rootBoneName = meshBones.FirstOrDefault(Function(x) x.Parent Is Nothing)?.Name
        Dim importResult = fbx.GetGeometryData(geometry, rootBoneName)
        Dim data = importResult.Data
        Dim updateBonePositions = False
        Dim stats As VertexWeightStat = Nothing

        If TypeOf mesh Is ISkeletalMeshAdapter Then
            Dim lodProfile = package.Profile.Mesh.FStaticLODModel
            Dim maxWeightCount = If(lodProfile.HasExtraBoneWeightArray, 6, 4)
            stats = importResult.GetWeightValidation(maxWeightCount)
            data.VertexBoneWeights = GetImportWeights(data, If(stats.IsValid, Nothing, CType(weightChoice, WeightChoice?)), maxWeightCount, rootBoneName)

            If data.GetBonePositionMismatch(meshBones).Any() Then
                If skeletonChoice = SkeletonChoice.UpdateSkeleton Then
                    updateBonePositions = True
                Else
                    data.MorphVertices(meshBones)
                End If
            End If
        End If

        data.Validate(file.Name, lod.MaxTriangleIndex)
        Dim boneMap As New BoneMap(If(data.VertexBoneWeights, New Dictionary(Of Integer, IEnumerable(Of IWeighedVertex))), meshBones)
        mesh.LoadGeometryData(lod.LODIndex, data, boneMap, updateBonePositions)
        mesh.ResetUniqueMaterialReferences()
        Return stats
    End Function

    ''' <summary>Packages.Objects.MainViewModel.GetImportWeights.</summary>
    Private Shared Function GetImportWeights(data As IExtendedGeometryData, choice As WeightChoice?, maxWeightCount As Integer, rootBoneName As String) As IReadOnlyDictionary(Of Integer, IEnumerable(Of IWeighedVertex))
        Dim result As New Dictionary(Of Integer, IEnumerable(Of IWeighedVertex))
        For vertexIndex = 0 To data.Vertices.Count() - 1
            Dim weights As IEnumerable(Of IWeighedVertex) = Nothing
            If data.VertexBoneWeights Is Nothing OrElse Not data.VertexBoneWeights.TryGetValue(vertexIndex, weights) Then weights = Array.Empty(Of IWeighedVertex)()

            If Not choice.HasValue Then
                If weights.Any() Then weights = VertexWeightNormalizer.PreNormalizeFBXWeights(weights, 1.0)
            ElseIf choice = WeightChoice.Normalize Then
                If weights.Any() Then weights = VertexWeightNormalizer.NormalizeWeights(weights, maxWeightCount)
            Else
                weights = VertexWeightNormalizer.DropExtraWeights(VertexWeightNormalizer.AssignRemainderToRootNode(weights, vertexIndex, rootBoneName), maxWeightCount)
            End If

            If weights.Any() Then result.Add(vertexIndex, weights.ToArray())
        Next
        Return result
    End Function

    ''' <summary>
    ''' Packages.Objects.MainViewModel.Save for the edited object, then Packages.MainViewModel.SaveCommand:
    ''' UpdateObjects and Write to &lt;name&gt;_copy.upk beside the package.
    ''' </summary>
    Private Shared Function SaveCopy(package As IPackageAdapter, edited As IObjectAdapter) As FileInfo
        edited.MarkedAsUpdated = True
        Dim result As New ObjectUpdateResult(edited, False, True, False, 0, CInt(edited.ExportObject.SerializedData.Size), CInt(edited.GetCalculatedLocalDataSize(package.Profile)))
        package.Updater.UpdateObjects({result})
        Dim file = package.FileInfo
        Dim copy As New FileInfo(Path.Combine(file.DirectoryName, $"{Path.GetFileNameWithoutExtension(file.Name)}_copy{file.Extension}"))
        If copy.Exists Then copy.Delete()
        package.Updater.Write(copy)
        copy.Refresh()
        Return copy
    End Function

    ''' <summary>FBXFile.Write as ExportFBXCommand calls it; the bitmap saver records what it gets.</summary>
    Private Shared Function ExportFBX(lod As IMeshLODAdapter, resolver As IExternalStorageResolver, file As FileInfo, Optional saved As List(Of String) = Nothing) As FileInfo
        Dim writer As New TextureWriter(lod, resolver, Sub(imageFile, size, bgra)
                                                           saved?.Add($"{imageFile.Name} {size.X}x{size.Y} {bgra.Length}")
                                                           System.IO.File.WriteAllBytes(imageFile.FullName, bgra)
                                                       End Sub)
        Call New FBXFile().Write(file, Path.GetFileNameWithoutExtension(file.Name), lod.GetMeshData(), writer)
        Return file
    End Function

    Private Shared Function WriteFBX(data As IExtendedGeometryData, name As String) As FileInfo
        Return FBXTests.WriteFBX(New FileInfo(Path.Combine(TestPackages.NewFolder(), name)), data)
    End Function

    Private Shared Sub AssertClose(expected As IEnumerable(Of FVector), actual As IEnumerable(Of FVector))
        Assert.Equal(expected.Count(), actual.Count())
        Assert.All(expected.Zip(actual), Sub(x) Assert.True(x.First.Equals(x.Second, 2), $"{x.First.X},{x.First.Y},{x.First.Z} <> {x.Second.X},{x.Second.Y},{x.Second.Z}"))
    End Sub
#End Region

#Region "Jobs"
    ''' <summary>Browse and view a mesh: LODs, sections, vertices, UVs, normals, materials and bones.</summary>
    <Theory>
    <InlineData("StaticMesh")>
    <InlineData("SkeletalMesh")>
    Public Sub MeshReadsFromPackage(kind As String)
        Dim source = TestMeshes.Geometry()
        Dim package = OpenSample()
        Assert.Equal("Crate", package.GetStaticMeshes().Single().ExportObject.ObjectName.ToString())
        Assert.Equal("Hand", package.GetSkeletalMeshes().Single().ExportObject.ObjectName.ToString())
        Dim mesh = GetMesh(package, kind)

        Dim lod = mesh.GetLODs().Single()
        Assert.Equal(2, lod.UVSetCount)
        Assert.Equal(VertexType.Float, lod.VertexType)
        Dim geometry = lod.GetGeometryData()
        AssertClose(source.Vertices, geometry.Vertices)
        Assert.Equal(source.TriangleIndices, geometry.TriangleIndices)

        Dim sections = lod.GetMeshSections().ToArray()
        Assert.Equal({2, 1}, sections.Select(Function(x) x.FaceCount))
        Assert.Equal({4, 3}, sections.Select(Function(x) x.VertexCount))
        Assert.Equal({4, 5, 6}, sections(1).TriangleIndices)
        Assert.Equal({"M_Wood", "M_Stone"}, sections.Select(Function(x) x.MaterialReference.ReferenceName))
        Assert.Equal({"M_Wood", "M_Stone"}, mesh.GetUniqueMaterialReferences().Select(Function(x) x.ReferenceName))
        AssertClose(source.Normals, sections(0).Normals)
        For uvSet = 0 To 1
            Assert.Equal(source.UVs(uvSet).Select(Function(x) (x.U, x.V)), sections(1).GetUVs(uvSet).Select(Function(x) (x.U, x.V)))
        Next
        ' The diffuse texture of M_Wood is its Texture property; M_Stone has none.
        Assert.Equal("Wood_D", sections(0).ResolveMaterial().Texture.ExportObject.ObjectName.ToString())
        Assert.Null(sections(1).ResolveMaterial().Texture)

        If kind = "SkeletalMesh" Then
            Dim bones = mesh.GetIndexedBones().ToArray()
            Assert.Equal({"Root", "Arm"}, bones.Select(Function(x) x.Name))
            Assert.Same(bones(0), bones(1).Parent)
            Assert.Equal(10.0F, bones(1).UE3Translation.X)
            Dim weights = lod.GetMeshData().GeometryData.VertexBoneWeights
            Assert.Equal(source.VertexBoneWeights.Keys, weights.Keys)
            Assert.All(weights.Values, Sub(x) Assert.Equal(255, x.Sum(Function(weight) weight.BoneWeightByte)))
            Assert.Equal({"Arm", "Root"}, weights(1).Select(Function(x) x.BoneName).OrderBy(Function(x) x))
        Else
            Assert.Empty(mesh.GetIndexedBones())
        End If
        ' A static section holds its flag; a skeletal mesh holds them in LODInfo.
        Assert.Equal({True, True}, sections.Select(Function(x) x.IsShadowEnabled.Value))
    End Sub

    ''' <summary>
    ''' Export a LOD: the FBX holds the geometry (and skeleton) and the diffuse texture of M_Wood is
    ''' written beside it; test-parsing the file (OpenFBXCommand) and reading it back give the LOD again.
    ''' </summary>
    <Theory>
    <InlineData("StaticMesh")>
    <InlineData("SkeletalMesh")>
    Public Sub ExportedLODReadsBack(kind As String)
        Dim source = TestMeshes.Geometry()
        Dim resolver As ExternalStorageResolver = Nothing
        Dim package = Open(TestMeshes.Sample().Write(Path.Combine(TestPackages.NewFolder(), "Meshes.upk")), resolver)
        Dim mesh = GetMesh(package, kind)
        Dim lod = mesh.GetLODs().Single()
        Dim saved As New List(Of String)

        Dim file = ExportFBX(lod, resolver, New FileInfo(Path.Combine(TestPackages.NewFolder(), $"{mesh.ExportObject.ObjectName}.fbx")), saved)

        ' 16x8 DXT1 decoded to BGRA; M_Stone resolves no texture.
        Assert.Equal({"Wood_D.png 16x8 512"}, saved)
        Assert.True(System.IO.File.Exists(Path.Combine(file.DirectoryName, "Wood_D.png")))
        Dim fbx As New FBXFile()
        Dim geometry = Assert.Single(fbx.Read(file))
        Assert.Equal(mesh.ExportObject.ObjectName.ToString(), geometry.MeshName)
        Dim result = fbx.GetGeometryData(geometry, "Root")
        Dim data = result.Data
        AssertClose(source.Vertices, data.Vertices)
        Assert.Equal(source.TriangleIndices, data.TriangleIndices)
        Assert.Equal({2, 1}, data.SectionTriangleCounts)
        Assert.Equal(source.UVs(1).Select(Function(x) x.V), data.UVs(1).Select(Function(x) x.V))
        If kind = "SkeletalMesh" Then
            Assert.Equal({"Root", "Arm"}, data.Bones.Select(Function(x) x.Name))
            Assert.Empty(data.GetBonePositionMismatch(mesh.GetIndexedBones()))
            Assert.Equal(255, data.VertexBoneWeights(5).Single().BoneWeightByte)
            ' Vertex 4 shares vertex 1's position and weights: one control point, so 6 weighted ones.
            Dim validation = result.GetWeightValidation(4)
            Assert.True(validation.IsValid)
            Assert.Equal(6, validation.Count)
        Else
            Assert.Empty(data.Bones)
        End If
    End Sub

    ''' <summary>
    ''' Import an FBX holding only the quad, twice as large, into the LOD; the saved copy reads back
    ''' the new geometry, one section left, and the other mesh still reads behind it.
    ''' </summary>
    <Theory>
    <InlineData("StaticMesh")>
    <InlineData("SkeletalMesh")>
    Public Sub ImportedFBXIsSavedIntoLOD(kind As String)
        Dim quad = TestMeshes.Geometry()
        quad.Vertices = quad.Vertices.Take(4).Select(Function(x) x * 2.0F).ToArray()
        quad.TriangleIndices = quad.TriangleIndices.Take(6).ToArray()
        quad.SectionTriangleCounts = {2}
        quad.SectionVertexCounts = {4}
        Dim file = WriteFBX(quad, "Quad.fbx")
        Dim package = OpenSample()
        Dim mesh = GetMesh(package, kind)

        ImportFBX(package, mesh, mesh.GetLODs().Single(), file)
        Dim copy = Open(SaveCopy(package, mesh))

        Dim saved = GetMesh(copy, kind)
        Dim lod = saved.GetLODs().Single()
        AssertClose(quad.Vertices, lod.GetGeometryData().Vertices)
        Assert.Equal({0, 1, 2, 0, 2, 3}, lod.GetGeometryData().TriangleIndices)
        Assert.Equal({"M_Wood"}, saved.GetUniqueMaterialReferences().Select(Function(x) x.ReferenceName))
        If kind = "SkeletalMesh" Then
            Assert.Equal(255, lod.GetMeshData().GeometryData.VertexBoneWeights(0).Single().BoneWeightByte)
            ' LODInfo's flags follow the section count.
            Assert.True(saved.GetIsShadowEnabled(0, 0))
            Assert.Null(saved.GetIsShadowEnabled(0, 1))
        End If
        AssertClose(TestMeshes.Geometry().Vertices, GetMesh(copy, If(kind = "StaticMesh", "SkeletalMesh", "StaticMesh")).GetLODs().Single().GetGeometryData().Vertices)
    End Sub

    ''' <summary>
    ''' Change a material of the mesh (MaterialsViewModel → EditMeshMaterial): every section on M_Wood
    ''' takes M_Stone, in the saved copy too.
    ''' </summary>
    <Theory>
    <InlineData("StaticMesh")>
    <InlineData("SkeletalMesh")>
    Public Sub ChangedMaterialIsSaved(kind As String)
        Dim package = OpenSample()
        Dim mesh = GetMesh(package, kind)
        Dim oldReference = mesh.GetUniqueMaterialReferences().First().Value.Index
        Dim newReference = mesh.GetUniqueMaterialReferences().Last().Value.Index

        For Each lod In mesh.GetLODs()
            For Each section In lod.GetMeshSections()
                If section.MaterialReference IsNot Nothing AndAlso section.MaterialReference.Value.Index = oldReference Then section.UpdateMaterial(newReference)
            Next
        Next
        Assert.Equal({"M_Stone"}, mesh.GetUniqueMaterialReferences().Select(Function(x) x.ReferenceName))
        Dim copy = Open(SaveCopy(package, mesh))

        Dim saved = GetMesh(copy, kind)
        Assert.Equal({"M_Stone", "M_Stone"}, saved.GetLODs().Single().GetMeshSections().Select(Function(x) x.MaterialReference.ReferenceName))
        Assert.Equal(TestMeshes.Geometry().TriangleIndices, saved.GetLODs().Single().GetGeometryData().TriangleIndices)
    End Sub
#End Region

#Region "Rules and error paths"
    ''' <summary>
    ''' A skeletal section on a material other sections share gets the new material appended to the
    ''' mesh's list (the LODs move by one reference); changing the same section again rewrites its own
    ''' entry, not the one it started on.
    ''' </summary>
    <Fact>
    Public Sub SkeletalSectionLeavesASharedMaterial()
        Dim builder As New TestPackageBuilder()
        Dim wood = builder.AddExport("Material", "M_Wood", builder.Properties())
        Dim stone = builder.AddExport("Material", "M_Stone", builder.Properties())
        Dim brick = builder.AddExport("Material", "M_Brick", builder.Properties())
        builder.AddSkeletalMesh("Hand", TestMeshes.Geometry(), {wood})
        Dim package = OpenSample(builder)
        Dim mesh = package.GetSkeletalMeshes().Single()
        Dim section = mesh.GetLODs().Single().GetMeshSections()(1)

        section.UpdateMaterial(stone)
        section.UpdateMaterial(brick)
        Dim copy = Open(SaveCopy(package, mesh))

        Dim saved = copy.GetSkeletalMeshes().Single()
        Assert.Equal({"M_Wood", "M_Brick"}, saved.GetMaterialReferences().Select(Function(x) x.ReferenceName))
        Assert.Equal({"M_Wood", "M_Brick"}, saved.GetLODs().Single().GetMeshSections().Select(Function(x) x.MaterialReference.ReferenceName))
        Assert.Equal(TestMeshes.Geometry().TriangleIndices, saved.GetLODs().Single().GetGeometryData().TriangleIndices)
    End Sub

    ''' <summary>Sections drawing from one shared chunk read their chunk's vertex counts.</summary>
    <Fact>
    Public Sub SkeletalSectionsShareAChunk()
        Dim builder As New TestPackageBuilder()
        Dim wood = builder.AddExport("Material", "M_Wood", builder.Properties())
        Dim stone = builder.AddExport("Material", "M_Stone", builder.Properties())
        builder.AddSkeletalMesh("Hand", TestMeshes.Geometry(), {wood, stone}, sharedChunk:=True)
        Dim lod = OpenSample(builder).GetSkeletalMeshes().Single().GetLODs().Single()

        Dim sections = lod.GetMeshSections().ToArray()
        Assert.Equal({2, 1}, sections.Select(Function(x) x.FaceCount))
        Assert.Equal({"M_Wood", "M_Stone"}, sections.Select(Function(x) x.MaterialReference.ReferenceName))
        ' Vertices 1, 2 and 4 have two bones.
        Assert.All(sections, Sub(x) Assert.Equal((4, 3), (x.RigidVertexCount.Value, x.SoftVertexCount.Value)))
        Assert.Equal(7, lod.GetMeshData().GeometryData.VertexBoneWeights.Count)
    End Sub

    ''' <summary>
    ''' An FBX skeleton whose Arm sits 2 units further: "update skeleton" moves the mesh's Arm, "morph
    ''' geometry" moves the vertices weighted to Arm back onto the mesh's skeleton.
    ''' </summary>
    <Theory>
    <InlineData(SkeletonChoice.UpdateSkeleton, 12.0F, 20.0F)>
    <InlineData(SkeletonChoice.MorphGeometry, 10.0F, 18.0F)>
    Public Sub MovedBoneFollowsTheSkeletonChoice(choice As SkeletonChoice, armX As Single, vertex5X As Single)
        Dim moved = TestMeshes.Geometry()
        DirectCast(moved.Bones(1), UE3Bone).UE3Translation.X = 12
        Dim file = WriteFBX(moved, "Moved.fbx")
        Dim package = OpenSample()
        Dim mesh = package.GetSkeletalMeshes().Single()

        ImportFBX(package, mesh, mesh.GetLODs().Single(), file, skeletonChoice:=choice)
        Dim saved = Open(SaveCopy(package, mesh)).GetSkeletalMeshes().Single()

        Assert.Equal(armX, saved.GetIndexedBones()(1).UE3Translation.X, 3)
        Dim vertices = saved.GetLODs().Single().GetGeometryData().Vertices
        Assert.Equal(7, vertices.Count())
        Assert.Equal(vertex5X, vertices(5).X, 3)
    End Sub

    ''' <summary>
    ''' Weights that fail validation (vertex 0 short of a full share and without Root, vertex 5 over a
    ''' full share) are counted, then handled as chosen in the validation dialog: normalize gives both
    ''' a full share, assign-to-root tops vertex 0 up with Root and keeps vertex 5 over a full share.
    ''' </summary>
    <Theory>
    <InlineData(WeightChoice.Normalize, 255, 1, 255)>
    <InlineData(WeightChoice.AssignToRoot, 255, 2, 383)>
    Public Sub InvalidWeightsAreHandledAsChosen(choice As WeightChoice, vertex0Sum As Integer, vertex0Bones As Integer, vertex5Sum As Integer)
        Dim source = TestMeshes.Geometry()
        Dim weights = source.VertexBoneWeights.ToDictionary(Function(x) x.Key, Function(x) x.Value)
        weights(0) = {New UE3WeighedVertex(0, "Arm", 102)}
        weights(5) = {New UE3WeighedVertex(5, "Root", 128), New UE3WeighedVertex(5, "Arm", 255)}
        source.VertexBoneWeights = weights
        Dim file = WriteFBX(source, "Weights.fbx")
        Dim package = OpenSample()
        Dim mesh = package.GetSkeletalMeshes().Single()

        Dim stats = ImportFBX(package, mesh, mesh.GetLODs().Single(), file, choice)

        Assert.False(stats.IsValid)
        Assert.Equal(2, stats.InvalidWeightCount)
        Assert.Equal(0.4, stats.MinWeight, 3)
        Assert.Equal(1.502, stats.MaxWeight, 3)
        Dim saved = Open(SaveCopy(package, mesh)).GetSkeletalMeshes().Single().GetLODs().Single().GetMeshData().GeometryData.VertexBoneWeights
        Assert.Equal((vertex0Sum, vertex0Bones), (saved(0).Sum(Function(x) x.BoneWeightByte), saved(0).Count()))
        Assert.Equal(vertex5Sum, saved(5).Sum(Function(x) x.BoneWeightByte))
        Assert.Equal(255, saved(2).Sum(Function(x) x.BoneWeightByte))
    End Sub

    ''' <summary>An FBX weighted to a bone the mesh's skeleton lacks is refused before the LOD changes.</summary>
    <Fact>
    Public Sub BoneMissingFromSkeletonIsRefused()
        Dim source = TestMeshes.Geometry()
        Dim finger As New UE3Bone("Finger", New VJointPos() With {.Position = New FVector(5, 0, 0), .Orientation = New FQuat(0, 0, 0, 1)}) With {.Parent = source.Bones(1)}
        source.Bones = source.Bones.Append(finger).ToArray()
        Dim weights = source.VertexBoneWeights.ToDictionary(Function(x) x.Key, Function(x) x.Value)
        weights(6) = {New UE3WeighedVertex(6, "Finger", 255)}
        source.VertexBoneWeights = weights
        Dim file = WriteFBX(source, "Finger.fbx")
        Dim package = OpenSample()
        Dim mesh = package.GetSkeletalMeshes().Single()
        Dim lod = mesh.GetLODs().Single()

        Dim thrown = Assert.Throws(Of NotSupportedException)(Function() ImportFBX(package, mesh, lod, file))
        Assert.Equal("Cannot import FBX: Bone 'Finger' not found in SkeletalMesh", thrown.Message)
        Assert.Equal(7, lod.GetGeometryData().Vertices.Count())
    End Sub
#End Region

End Class
