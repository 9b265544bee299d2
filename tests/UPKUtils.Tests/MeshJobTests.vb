Imports UPK.Explorer.Packages.Dialogs
Imports UPK.Explorer.Packages.Objects
Imports UPK.Utils.Adapters.Objects.Meshes
Imports UPK.Utils.Core
Imports UPK.Utils.Core.Meshes
Imports UPK.Utils.Core.Meshes.Skeletals
Imports UPK.Utils.ExternalStorages
Imports UPK.Utils.FBX
Imports UPK.Utils.Images.Converters
Imports UPK.Utils.Meshes

''' <summary>
''' The mesh jobs on the package of TestMeshes.Sample (static mesh Crate and skeletal mesh Hand on the
''' same geometry, sections on M_Wood and M_Stone): browse and view (002's MeshCollections and the mesh
''' tabs), export a LOD to FBX (what LODViewModelBase.ExportFBXCommand calls), import an FBX into a LOD
''' and change materials (the object editor's IMeshManager and its Materials tab, its dialogs answered),
''' saved as Packages.MainViewModel.SaveCommand saves the package copy.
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

    Public Sub New()
        ExplorerCalls.Start()
    End Sub

#Region "The jobs' calls"
    Private Shared Function OpenSample(Optional builder As TestPackageBuilder = Nothing) As PackageEditor
        Return ExplorerCalls.OpenFile(If(builder, TestMeshes.Sample()).Write(Path.Combine(TestPackages.NewFolder(), "Meshes.upk")))
    End Function

    Private Shared Function ObjectName(kind As String) As String
        Return If(kind = "StaticMesh", "Crate", "Hand")
    End Function

    ''' <summary>The mesh selected in the Objects tab; its detail is the IMeshManager of its tabs.</summary>
    Private Shared Function GetMesh(editor As PackageEditor, kind As String) As IMeshAdapter
        Return DirectCast(editor.Open(ObjectName(kind)).Adapter, IMeshAdapter)
    End Function

    ''' <summary>SaveCommand, then the copy opened as the user opens it.</summary>
    Private Shared Function SavedMesh(editor As PackageEditor, kind As String) As IMeshAdapter
        Return GetMesh(ExplorerCalls.OpenFile(editor.SaveCopy()), kind)
    End Function

    ''' <summary>ImportFBXCommand of the LOD, the file picked in the open dialog.</summary>
    Private Shared Function ImportFBX(editor As PackageEditor, kind As String, file As FileInfo) As Task
        Dim detail = editor.Open(ObjectName(kind))
        detail.ImportFileName = file.FullName
        Dim mesh = DirectCast(detail.Adapter, IMeshAdapter)
        Return detail.ImportFBXAsync(mesh, mesh.GetLODs().Single())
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
    ''' <summary>
    ''' Browse and view a mesh: the Meshes tab lists both, the selected one shows its LODs, sections,
    ''' vertices, UVs, normals, materials and bones.
    ''' </summary>
    <Theory>
    <InlineData("StaticMesh")>
    <InlineData("SkeletalMesh")>
    Public Sub MeshReadsFromPackage(kind As String)
        Dim source = TestMeshes.Geometry()
        Dim editor = OpenSample()
        Dim meshes As New UPK.Explorer.MeshCollections.MainViewModel({editor.Package}, editor.GameComponent, True, editor.Resolver)
        ' The list is read on a worker; the detail it then makes for the first row (Meshes.MainViewModel,
        ' whose tabs take a WPF brush) reads that mesh on the worker before it fails here, so the mesh is read
        ' from a second open of the package, and the tabs shown are made as its factories make them.
        meshes.Initialize()
        Assert.True(Threading.SpinWait.SpinUntil(Function() meshes.Items IsNot Nothing, 5000))

        Assert.Equal({"Crate StaticMesh", "Hand SkeletalMesh"}, meshes.Items.Select(Function(x) $"{x.Name} {x.ClassName}"))
        Dim mesh = GetMesh(ExplorerCalls.OpenFile(editor.Package.FileInfo), kind)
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
        Assert.Equal({"Exports[1]: M_Wood (Material)", "Exports[2]: M_Stone (Material)"}, New UPK.Explorer.Meshes.MaterialsViewModel(mesh).Materials)
        AssertClose(source.Normals, sections(0).Normals)
        For uvSet = 0 To 1
            Assert.Equal(source.UVs(uvSet).Select(Function(x) (x.U, x.V)), sections(1).GetUVs(uvSet).Select(Function(x) (x.U, x.V)))
        Next
        ' The diffuse texture of M_Wood is its Texture property; M_Stone has none.
        Assert.Equal("Wood_D", sections(0).ResolveMaterial().Texture.ExportObject.ObjectName.ToString())
        Assert.Null(sections(1).ResolveMaterial().Texture)

        If kind = "SkeletalMesh" Then
            Assert.Equal({"Root", "Arm"}, New UPK.Explorer.Meshes.BonesViewModel(mesh).SkeletonBoneNames)
            Dim bones = mesh.GetIndexedBones().ToArray()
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
        Dim editor = OpenSample()
        Dim mesh = GetMesh(editor, kind)
        Dim lod = mesh.GetLODs().Single()
        Dim saved As New List(Of String)

        Dim file = ExportFBX(lod, editor.Resolver, New FileInfo(Path.Combine(TestPackages.NewFolder(), $"{mesh.ExportObject.ObjectName}.fbx")), saved)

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
    Public Async Function ImportedFBXIsSavedIntoLOD(kind As String) As Task
        Dim quad = TestMeshes.Geometry()
        quad.Vertices = quad.Vertices.Take(4).Select(Function(x) x * 2.0F).ToArray()
        quad.TriangleIndices = quad.TriangleIndices.Take(6).ToArray()
        quad.SectionTriangleCounts = {2}
        quad.SectionVertexCounts = {4}
        Dim file = WriteFBX(quad, "Quad.fbx")
        Dim editor = OpenSample()

        Await ImportFBX(editor, kind, file)
        Dim copy = ExplorerCalls.OpenFile(editor.SaveCopy())

        Dim saved = GetMesh(copy, kind)
        Dim lod = saved.GetLODs().Single()
        AssertClose(quad.Vertices, lod.GetGeometryData().Vertices)
        Assert.Equal({0, 1, 2, 0, 2, 3}, lod.GetGeometryData().TriangleIndices)
        AssertClose(quad.Binormals.Take(4), lod.GetMeshData().GeometryData.Binormals)
        Assert.Equal({"M_Wood"}, saved.GetUniqueMaterialReferences().Select(Function(x) x.ReferenceName))
        If kind = "SkeletalMesh" Then
            Assert.Equal(255, lod.GetMeshData().GeometryData.VertexBoneWeights(0).Single().BoneWeightByte)
            ' LODInfo's flags follow the section count.
            Assert.True(saved.GetIsShadowEnabled(0, 0))
            Assert.Null(saved.GetIsShadowEnabled(0, 1))
        End If
        AssertClose(TestMeshes.Geometry().Vertices, GetMesh(copy, If(kind = "StaticMesh", "SkeletalMesh", "StaticMesh")).GetLODs().Single().GetGeometryData().Vertices)
    End Function

    ''' <summary>
    ''' Change a material of the mesh in its Materials tab (EditCommand of the M_Wood row, then
    ''' EditMeshMaterial): every section on M_Wood takes M_Stone, in the saved copy too, and the UV
    ''' Maps tab lists the new materials.
    ''' </summary>
    <Theory>
    <InlineData("StaticMesh")>
    <InlineData("SkeletalMesh")>
    Public Sub ChangedMaterialIsSaved(kind As String)
        Dim editor = OpenSample()
        Dim detail = editor.Open(ObjectName(kind))
        Dim mesh = DirectCast(detail.Adapter, IMeshAdapter)
        Dim materials As New UPK.Explorer.Packages.Objects.Meshes.MaterialsViewModel(mesh, editor.Package, editor, detail)
        ' The UV Maps tab, with a listener bound to its list as WPF binds it.
        Dim uvs As New UPK.Explorer.Packages.Objects.Meshes.UVsViewModel(mesh, detail)
        Dim listChanged = False
        AddHandler DirectCast(uvs.Materials, Specialized.INotifyCollectionChanged).CollectionChanged, Sub() listChanged = True

        editor.PickExport("M_Stone")
        DirectCast(materials.Properties.Cast(Of NamedEditableValueViewModel)().First().Content, ValueEditors.SimpleTypes.ObjectReferenceViewModel).EditCommand.Execute(Nothing)

        Assert.Equal({"M_Stone"}, mesh.GetUniqueMaterialReferences().Select(Function(x) x.ReferenceName))
        Assert.True(listChanged)
        Assert.Equal({"M_Stone"}, uvs.Materials.Select(Function(x) x.Name))
        Assert.Same(uvs.Materials.First(), uvs.SelectedMaterial)
        Dim saved = SavedMesh(editor, kind)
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
    Public Async Function SkeletalSectionLeavesASharedMaterial() As Task
        Dim builder As New TestPackageBuilder()
        Dim wood = builder.AddExport("Material", "M_Wood", builder.Properties())
        builder.AddExport("Material", "M_Stone", builder.Properties())
        builder.AddExport("Material", "M_Brick", builder.Properties())
        builder.AddSkeletalMesh("Hand", TestMeshes.Geometry(), {wood})
        Dim editor = OpenSample(builder)
        Dim detail = editor.Open("Hand")
        Dim section = DirectCast(detail.Adapter, IMeshAdapter).GetLODs().Single().GetMeshSections()(1)

        editor.PickExport("M_Stone")
        Await detail.EditMeshSectionMaterial(section)
        editor.PickExport("M_Brick")
        Await detail.EditMeshSectionMaterial(section)

        Dim saved = DirectCast(SavedMesh(editor, "SkeletalMesh"), ISkeletalMeshAdapter)
        Assert.Equal({"M_Wood", "M_Brick"}, saved.GetMaterialReferences().Select(Function(x) x.ReferenceName))
        Assert.Equal({"M_Wood", "M_Brick"}, saved.GetLODs().Single().GetMeshSections().Select(Function(x) x.MaterialReference.ReferenceName))
        Assert.Equal(TestMeshes.Geometry().TriangleIndices, saved.GetLODs().Single().GetGeometryData().TriangleIndices)
    End Function

    ''' <summary>Sections drawing from one shared chunk read their chunk's vertex counts.</summary>
    <Fact>
    Public Sub SkeletalSectionsShareAChunk()
        Dim builder As New TestPackageBuilder()
        Dim wood = builder.AddExport("Material", "M_Wood", builder.Properties())
        Dim stone = builder.AddExport("Material", "M_Stone", builder.Properties())
        builder.AddSkeletalMesh("Hand", TestMeshes.Geometry(), {wood, stone}, sharedChunk:=True)
        Dim lod = GetMesh(OpenSample(builder), "SkeletalMesh").GetLODs().Single()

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
    Public Async Function MovedBoneFollowsTheSkeletonChoice(choice As SkeletonChoice, armX As Single, vertex5X As Single) As Task
        Dim moved = TestMeshes.Geometry()
        DirectCast(moved.Bones(1), UE3Bone).UE3Translation.X = 12
        Dim file = WriteFBX(moved, "Moved.fbx")
        Dim editor = OpenSample()

        editor.Confirm(Of SelectSkeletonImportViewModel)(Sub(dialog)
                                                             Assert.Equal((1, 2), (dialog.MismatchCount, dialog.TotalCount))
                                                             If choice = SkeletonChoice.UpdateSkeleton Then dialog.IsUpdateSkeleton = True Else dialog.IsMorphGeometry = True
                                                         End Sub)
        Await ImportFBX(editor, "SkeletalMesh", file)
        Dim saved = SavedMesh(editor, "SkeletalMesh")

        Assert.Equal(armX, saved.GetIndexedBones()(1).UE3Translation.X, 3)
        Dim vertices = saved.GetLODs().Single().GetGeometryData().Vertices
        Assert.Equal(7, vertices.Count())
        Assert.Equal(vertex5X, vertices(5).X, 3)
    End Function

    ''' <summary>
    ''' Weights that fail validation (vertex 0 short of a full share and without Root, vertex 2 at
    ''' 0.5/0.5 rounded to the bytes 128 + 128, vertex 5 over a full share) are counted in the validation
    ''' dialog, then handled as chosen there: normalize gives each a full share, assign-to-root tops
    ''' vertex 0 up with Root and fixes the byte rounding of the others.
    ''' </summary>
    <Theory>
    <InlineData(WeightChoice.Normalize, 1)>
    <InlineData(WeightChoice.AssignToRoot, 2)>
    Public Async Function InvalidWeightsAreHandledAsChosen(choice As WeightChoice, vertex0Bones As Integer) As Task
        Dim source = TestMeshes.Geometry()
        Dim weights = source.VertexBoneWeights.ToDictionary(Function(x) x.Key, Function(x) x.Value)
        weights(0) = {New UE3WeighedVertex(0, "Arm", 102)}
        weights(2) = {New UE3WeighedVertex(2, "Root", 128), New UE3WeighedVertex(2, "Arm", 128)}
        weights(5) = {New UE3WeighedVertex(5, "Root", 128), New UE3WeighedVertex(5, "Arm", 255)}
        source.VertexBoneWeights = weights
        Dim file = WriteFBX(source, "Weights.fbx")
        Dim editor = OpenSample()

        editor.Confirm(Of VertexWeightValidationViewModel)(Sub(dialog)
                                                               Assert.StartsWith("FBX has 3/6 vertices with a weight not equal to 1:", dialog.Caption)
                                                               If choice = WeightChoice.Normalize Then dialog.IsNormalize = True Else dialog.IsAssignToRoot = True
                                                           End Sub)
        Await ImportFBX(editor, "SkeletalMesh", file)

        Dim saved = SavedMesh(editor, "SkeletalMesh").GetLODs().Single().GetMeshData().GeometryData.VertexBoneWeights
        Assert.Equal((255, vertex0Bones), (saved(0).Sum(Function(x) x.BoneWeightByte), saved(0).Count()))
        Assert.Equal({255, 255}, {2, 5}.Select(Function(x) saved(x).Sum(Function(weight) weight.BoneWeightByte)))
    End Function

    ''' <summary>An FBX weighted to a bone the mesh's skeleton lacks is refused before the LOD changes.</summary>
    <Fact>
    Public Async Function BoneMissingFromSkeletonIsRefused() As Task
        Dim source = TestMeshes.Geometry()
        Dim finger As New UE3Bone("Finger", New VJointPos() With {.Position = New FVector(5, 0, 0), .Orientation = New FQuat(0, 0, 0, 1)}) With {.Parent = source.Bones(1)}
        source.Bones = source.Bones.Append(finger).ToArray()
        Dim weights = source.VertexBoneWeights.ToDictionary(Function(x) x.Key, Function(x) x.Value)
        weights(6) = {New UE3WeighedVertex(6, "Finger", 255)}
        source.VertexBoneWeights = weights
        Dim file = WriteFBX(source, "Finger.fbx")
        Dim editor = OpenSample()
        Dim message As String = Nothing

        editor.Confirm(Of MessageBoxViewModel)(Sub(dialog) message = dialog.Message)
        Await ImportFBX(editor, "SkeletalMesh", file)

        Assert.Equal("Cannot import FBX: Bone 'Finger' not found in SkeletalMesh", message)
        Assert.Equal(7, GetMesh(editor, "SkeletalMesh").GetLODs().Single().GetGeometryData().Vertices.Count())
    End Function
#End Region

End Class
