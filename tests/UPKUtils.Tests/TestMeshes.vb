' Usage: StaticMesh and SkeletalMesh exports for TestPackageBuilder (shipped profile, Dishonored PC 801/30). Each LOD is a
' template model (one section, one chunk, one placeholder vertex/index in each stream) filled by the library's own
' LoadGeometry from an in-memory geometry, then written with the library's Write methods.
'   Dim geometry = TestMeshes.Geometry()                          ' 7 vertices, sections of 2 and 1 triangles, Root/Arm skeleton
'   builder.AddStaticMesh("Crate", geometry, {wood, stone})       ' one material reference per section
'   builder.AddSkeletalMesh("Hand", geometry, {wood, stone})      ' skeleton from geometry.Bones, weights from VertexBoneWeights,
'                                                                 ' LODInfo(0).bEnableShadowCasting on for every section;
'                                                                 ' sharedChunk:=True makes the sections share one chunk
' TestMeshes.Sample() is the standard mesh package: texture Wood_D, materials M_Wood (Texture = Wood_D) and M_Stone, static
' mesh Crate and skeletal mesh Hand on that geometry.
Imports UPK.Utils.Adapters.Objects.Textures
Imports UPK.Utils.Compressions
Imports UPK.Utils.Core
Imports UPK.Utils.Core.Meshes
Imports UPK.Utils.Core.Meshes.Skeletals
Imports UPK.Utils.Core.Meshes.Statics
Imports UPK.Utils.IO
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.Meshes
Imports UPK.Utils.PackageProfiles

''' <summary>
''' Each builder extension passes AddExport a callback that receives the export's file offset, so
''' offsets written into the mesh data are absolute file positions.
''' </summary>
Public Module TestMeshes

    ''' <summary>
    ''' A quad (section 0, vertices 0-3) and a triangle (section 1, vertices 4-6); vertex 4 sits on
    ''' vertex 1 with other UVs. Root at the origin, Arm 10 units along X; the weights go from Root
    ''' (X = 0) to Arm (X = 20), so vertices 1 and 4 carry the same weights.
    ''' </summary>
    Public Function Geometry() As ExtendedGeometryData
        Dim positions = {New FVector(0, 0, 0), New FVector(10, 0, 0), New FVector(10, 10, 0), New FVector(0, 10, 0),
                         New FVector(10, 0, 0), New FVector(20, 0, 0), New FVector(20, 10, 0)}
        ' Both bones keep identity orientation; Root must come before Arm in Bones, since parent
        ' indexes are taken from its order.
        Dim root As New UE3Bone("Root", New VJointPos() With {.Position = New FVector(0, 0, 0), .Orientation = New FQuat(0, 0, 0, 1)})
        Dim arm As New UE3Bone("Arm", New VJointPos() With {.Position = New FVector(10, 0, 0), .Orientation = New FQuat(0, 0, 0, 1)}) With {.Parent = root}
        Dim weights As New Dictionary(Of Integer, IEnumerable(Of IWeighedVertex))
        For i = 0 To positions.Length - 1
            ' Arm weight is X * 12.75 capped at 255: X = 0 gives 0, X = 20 gives 255, and X = 10
            ' gives 127.5, which CByte rounds to 128, so vertices 1 and 4 get Root 127 and Arm
            ' 128.
            Dim armWeight = CByte(Math.Min(255, positions(i).X * 12.75F))
            ' A vertex whose weight lies wholly on one bone gets a single influence; the others
            ' get two that sum to 255.
            weights.Add(i, If(armWeight = 0, {New UE3WeighedVertex(i, "Root", 255)},
                           If(armWeight = 255, {New UE3WeighedVertex(i, "Arm", 255)},
                              {New UE3WeighedVertex(i, "Root", 255 - armWeight), New UE3WeighedVertex(i, "Arm", armWeight)})))
        Next
        ' Triangle indices are global: the quad's two triangles use vertices 0-3 and the triangle
        ' 4-6. The flat mesh lies in the XY plane, so every normal is +Z, binormal +Y and tangent
        ' +X.
        Dim data As New ExtendedGeometryData With {
            .Vertices = positions,
            .TriangleIndices = {0, 1, 2, 0, 2, 3, 4, 5, 6},
            .Normals = positions.Select(Function(x) New FVector(0, 0, 1)).ToArray(),
            .Binormals = positions.Select(Function(x) New FVector(0, 1, 0)).ToArray(),
            .Tangents = positions.Select(Function(x) New FVector(1, 0, 0)).ToArray(),
            .SectionTriangleCounts = {2, 1},
            .SectionVertexCounts = {4, 3},
            .Bones = {root, arm},
            .VertexBoneWeights = weights
        }
        ' UV set 0: U = X / 20 spans 0 to 1 and V = Y / 10, except vertex 4, which gets V 0.75;
        ' vertex 1 has (0.5, 0) and vertex 4 (0.5, 0.75), so the coincident pair differs in UV.
        data.SetUV(0, positions.Select(Function(x, i) New FMeshUVFloat() With {.U = x.X / 20.0F, .V = If(i = 4, 0.75F, x.Y / 10.0F)}).ToArray())
        ' UV set 1: U stays 0.5 and V = X / 40 runs from 0 to 0.5.
        data.SetUV(1, positions.Select(Function(x) New FMeshUVFloat() With {.U = 0.5F, .V = x.X / 40.0F}).ToArray())
        Return data
    End Function

    ''' <summary>
    ''' Geometry() is called once per mesh, so each mesh gets its own instance; M_Wood's Texture
    ''' property references the Wood_D export index.
    ''' </summary>
    Public Function Sample() As TestPackageBuilder
        Dim builder As New TestPackageBuilder()
        Dim texture = builder.AddTexture("Wood_D", UPixelFormat.PF_DXT1, TestTextures.BlockMips(UPixelFormat.PF_DXT1, 16, 8, 1))
        Dim wood = builder.AddExport("Material", "M_Wood", builder.Properties(builder.ObjectProperty("Texture", texture)))
        Dim stone = builder.AddExport("Material", "M_Stone", builder.Properties())
        builder.AddStaticMesh("Crate", Geometry(), {wood, stone})
        builder.AddSkeletalMesh("Hand", Geometry(), {wood, stone})
        Return builder
    End Function

    <Extension>
    Public Function AddStaticMesh(builder As TestPackageBuilder, name As String, data As IExtendedGeometryData, materials As Integer()) As Integer
        Dim profile = builder.Profile
        Dim properties = builder.Properties()
        Return builder.AddExport("StaticMesh", name, Function(objectOffset) Bytes(profile, Sub(writer, stream)
                                                                                              writer.WriteBytes(properties)
                                                                                              Bounds(data).Write(writer, profile)
                                                                                              UObjectReference.Create(0).Write(writer, profile) ' body setup
                                                                                              Call New TBulkArray(Of FkDOPNodeLegacy)().Write(writer, profile)
                                                                                              Call New TBulkArray(Of FkDOPTriangle)().Write(writer, profile)
                                                                                              writer.WriteInt32(18) ' internal version
                                                                                              writer.WriteInt32(1) ' LOD count
                                                                                              ' objectOffset + stream.Length is the absolute
                                                                                              ' position where the LOD starts, the base StaticLOD
                                                                                              ' uses for its bulk data offset.
                                                                                              StaticLOD(data, materials, objectOffset + stream.Length, profile).Write(writer, profile)
                                                                                          End Sub))
    End Function

    <Extension>
    Public Function AddSkeletalMesh(builder As TestPackageBuilder, name As String, data As IExtendedGeometryData, materials As Integer(), Optional sharedChunk As Boolean = False) As Integer
        ' LODInfo(0).bEnableShadowCasting: one flag byte per section, all on.
        Dim flags = BitConverter.GetBytes(data.SectionTriangleCounts.Count()).Concat(Enumerable.Repeat(CByte(1), data.SectionTriangleCounts.Count())).ToArray()
        ' An array of one LODInfo struct: the count 1, the bEnableShadowCasting tag with its
        ' flags, then the None name that ends the struct's properties.
        Dim lodInfo = BitConverter.GetBytes(1).Concat(builder.Tag("bEnableShadowCasting", "ArrayProperty", flags)).Concat(builder.NameReference("None")).ToArray()
        Dim properties = builder.Properties(builder.Tag("LODInfo", "ArrayProperty", lodInfo))
        ' Bone names go into the name table here, before the export callback runs; boneNames(i)
        ' lines up with data.Bones(i).
        Dim boneNames = data.Bones.Select(Function(x) builder.AddName(x.Name)).ToArray()
        Return builder.AddExport("SkeletalMesh", name, Function(objectOffset) SkeletalMeshData(builder.Profile, properties, boneNames, data, materials, sharedChunk, objectOffset))
    End Function

    Private Function SkeletalMeshData(profile As IPackageProfile, properties As Byte(), boneNames As Integer(), data As IExtendedGeometryData, materials As Integer(), sharedChunk As Boolean, objectOffset As Long) As Byte()
        ' A list, so IndexOf yields each parent's index in the written skeleton.
        Dim bones = data.Bones.ToList()
        Return Bytes(profile, Sub(writer, stream)
                                  writer.WriteBytes(properties)
                                  Call New UNameIndex().Write(writer, profile) ' bone name: None
                                  Call New FVector().Write(writer, profile) ' offset
                                  writer.WriteSingle(1.0F) ' radius
                                  Bounds(data).Write(writer, profile)
                                  Dim materialReferences As New TArray(Of UObjectReference)()
                                  materials.ToList().ForEach(Sub(x) materialReferences.AddItem(UObjectReference.Create(x)))
                                  materialReferences.Write(writer, profile)
                                  Call New FVector().Write(writer, profile) ' mesh origin
                                  Call New FRotator().Write(writer, profile)
                                  Call New TArray(Of ByteArrayItem)().Write(writer, profile) ' edge skeleton
                                  Dim skeleton As New TArray(Of FMeshBone)()
                                  For i = 0 To bones.Count - 1
                                      Dim bone = bones(i)
                                      skeleton.AddItem(New FMeshBone With {
                                          .Name = New UNameIndex With {.NameIndex = boneNames(i)},
                                          .BonePos = New VJointPos With {.Orientation = bone.UE3Rotation, .Position = bone.UE3Translation},
                                          .ParentIndex = If(bone.Parent Is Nothing, i, bones.IndexOf(bone.Parent)),
                                          .NumChildren = bones.Where(Function(x) x.Parent Is bone).Count()})
                                  Next
                                  skeleton.Write(writer, profile)
                                  ' The bone count is written as the depth; for the Root to Arm
                                  ' chain both are 2.
                                  writer.WriteInt32(bones.Count) ' skeletal depth
                                  writer.WriteInt32(1) ' LOD count
                                  ' As in AddStaticMesh, the offset passed is the LOD's absolute
                                  ' start in the file.
                                  SkeletalLOD(data, materials.Length, sharedChunk, objectOffset + stream.Length, profile).Write(writer, profile)
                                  Call New TArray(Of FNameWithInt32)().Write(writer, profile)
                              End Sub)
    End Function

    ''' <summary>
    ''' For the sample, min (0, 0, 0) and max (20, 10, 0) give origin (10, 5, 0) and extent (10, 5,
    ''' 0); the sphere radius is a fixed 20.
    ''' </summary>
    Private Function Bounds(data As IGeometryData) As FBoxSphereBounds
        Dim min = FVector.Min(data.Vertices)
        Dim max = FVector.Max(data.Vertices)
        Return New FBoxSphereBounds With {.Origin = (min + max) / 2.0F, .BoxExtent = (max - min) / 2.0F, .SphereRadius = 20}
    End Function

    ''' <summary>Template model of the profile: one section, one placeholder in each stream LoadGeometry replaces.</summary>
    Private Function StaticLOD(data As IExtendedGeometryData, materials As Integer(), offset As Long, profile As IPackageProfile) As FStaticMeshLODModel
        ' Only the first material goes into the template section; the others are set after
        ' LoadGeometry has built the remaining sections.
        Dim section As New FStaticMeshSection With {.Material = UObjectReference.Create(materials(0)), .EnableShadowCasting = 1, .TriangleIndexRanges = New TArray(Of Int32Pair)()}
        section.TriangleIndexRanges.AddItem(New Int32Pair())
        ' VertexSize 12 is one FVector of three singles.
        Dim lod As New FStaticMeshLODModel With {
            .BulkData = FByteBulkData.Create(CompressionFlag.None, offset, New Byte() {}, 0, False, False, profile),
            .Sections = New TArray(Of FStaticMeshSection)(),
            .VertexStream = New FStaticMeshVertexStream With {.VertexSize = 12, .Verts = New TBulkArray(Of FVector)()},
            .UVStream = New FStaticMeshUVStream With {.UVSetCount = 2, .ItemSize = 24, .UseFullPrecisionUVs = 1, .HasStaticFloatUVs = True, .HasPosAndNormals = True, .UVs = New TBulkArray(Of FStaticMeshUVItem)()},
            .ColorStream = New FStaticMeshColorStream With {.ItemSize = 4},
            .Indices = New FIndexBuffer With {.Indices = New TBulkArray(Of UInt16ArrayItem)()},
            .Indices2 = New FIndexBuffer With {.Indices = New TBulkArray(Of UInt16ArrayItem)()}}
        lod.Sections.AddItem(section)
        lod.VertexStream.Verts.AddItem(New FVector())
        lod.UVStream.UVs.AddItem(New FStaticMeshUVItem With {.HasPosAndNormals = True, .HasUVFloat = True, .UVSetCount = 2, .Tangent = New FPackedNormal(), .Normal = New FPackedNormal()})
        lod.Indices.Indices.AddItem(New UInt16ArrayItem())

        lod.LoadGeometry(data, profile)
        ' Relies on LoadGeometry making one section per SectionTriangleCounts entry; materials
        ' must not outnumber the sections.
        For i = 1 To materials.Length - 1
            lod.Sections.Items(i).Material.Update(materials(i))
        Next
        Return lod
    End Function

    ''' <summary>With sharedChunk, every section draws from one chunk holding all vertices and bones.</summary>
    Private Function SkeletalLOD(data As IExtendedGeometryData, materialCount As Integer, sharedChunk As Boolean, offset As Long, profile As IPackageProfile) As FStaticLODModel
        Dim lod As New FStaticLODModel With {
            .Sections = New TArray(Of FSkelMeshSection)(),
            .IndexBuffer = New FSkelIndexBuffer With {.ItemSize = 2, .Indices16 = New TBulkArray(Of UInt16ArrayItem)()},
            .UsedBones = New TArray(Of Int16ArrayItem)(),
            .Chunks = New TArray(Of FSkelMeshChunk)(),
            .F24ByteArray = New TArray(Of ByteArrayItem)(),
            .BulkData = FByteBulkData.Create(CompressionFlag.None, 0, New Byte() {}, 0, False, False, profile),
            .NumUVSets = 2,
            .GPUSkin = New FSkeletalMeshVertexBuffer With {.NumUVSets = 2, .UVSetCount = 2, .bUseFullPrecisionUVs = 1, .VertexType = VertexType.Float,
                                                           .MeshExtension = New FVector(), .MeshOrigin = New FVector(), .VertsFloat = New TBulkArray(Of FGPUVertFloat)()},
            .ExtraVertexInfluences = New TArray(Of FSkeletalMeshVertexInfluences)()}
        lod.Sections.AddItem(New FSkelMeshSection())
        lod.Chunks.AddItem(New FSkelMeshChunk With {.RigidVerts = New TArray(Of FRigidVertex)(), .SoftVerts = New TArray(Of FSoftVertex)(), .Bones = New TArray(Of Int16ArrayItem)()})
        lod.IndexBuffer.Indices16.AddItem(New UInt16ArrayItem())

        ' The counts are overridden on the new object loaded, so the caller's data keeps its own
        ' section counts.
        Dim loaded As New ExtendedGeometryData()
        loaded.MergeGeometry(data)
        Dim counts = data.SectionTriangleCounts.ToArray()
        If sharedChunk Then
            ' With one section of 3 triangles and 7 vertices, LoadGeometry builds a single chunk
            ' holding all vertices and bones.
            loaded.SectionTriangleCounts = {counts.Sum()}
            loaded.SectionVertexCounts = {data.SectionVertexCounts.Sum()}
        End If
        lod.LoadGeometry(loaded, New BoneMap(data.VertexBoneWeights, data.Bones), profile)
        If sharedChunk Then
            ' Section 0 is then cut back to its own count; for the sample the added section starts
            ' at index 2 * 3 = 6 with 1 triangle, in chunk 0.
            lod.Sections.Items(0).NumTriangles = counts(0)
            For i = 1 To counts.Length - 1
                lod.Sections.AddItem(New FSkelMeshSection With {.ChunkIndex = 0, .FirstTriangleIndex = counts.Take(i).Sum() * 3, .NumTriangles = counts(i)})
            Next
        End If
        ' Section 0 keeps its material index; each later section gets its own, so materialCount
        ' must not exceed the section count.
        For i = 1 To materialCount - 1
            lod.Sections.Items(i).MaterialIndex = CShort(i)
        Next
        ' The bulk data follows everything but itself, the UV set count, the vertex buffer and the influences.
        Dim tail = 16 + 4 + lod.GPUSkin.GetCalculatedLocalDataSize(profile) + lod.ExtraVertexInfluences.GetCalculatedLocalDataSize(profile)
        ' The LOD size is measured while the empty placeholder bulk data from the template is in
        ' place; the replacement also has an empty payload, so it serialises to the same size.
        lod.BulkData = FByteBulkData.Create(CompressionFlag.None, offset + lod.GetCalculatedLocalDataSize(profile) - tail, New Byte() {}, 0, False, False, profile)
        ' The same 2 as the index buffer's ItemSize.
        lod.BulkData.ElementSize = 2
        Return lod
    End Function

    ''' <summary>
    ''' The callback gets the stream too, so it can read stream.Length as the number of bytes
    ''' written so far when computing offsets.
    ''' </summary>
    Private Function Bytes(profile As IPackageProfile, write As Action(Of IUBinaryWriter, MemoryStream)) As Byte()
        Dim stream As New MemoryStream()
        Using writer As New UUncompressedBinaryWriter(stream, DataRange.FromSize(0, 0), profile.Id.Endianness)
            write(writer, stream)
        End Using
        ' ToArray runs after the writer is disposed, so anything the writer held back is in the
        ' stream; MemoryStream.ToArray still works once the stream is closed.
        Return stream.ToArray()
    End Function
End Module
