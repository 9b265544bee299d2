' Holds one level-of-detail block of a skeletal mesh as read from and written to a package, where
' the package profile decides which optional fields exist and in what order they appear. ReadData,
' WriteData and the two size functions walk the same profile checks in the same order, so the
' layout and the computed size stay in step; a new field has to be added to all four. LoadGeometry
' rebuilds sections, chunks, index buffers, bone lists, edges, vertex buffer and colors from
' imported geometry, then measures the part before the bulk data again to shift later offsets.
' GetGeometryData and GetExtendedGeometryData go the other way, exporting triangles, vertices and
' per-vertex bone weights. Port converts nothing: it checks that two profiles share a layout and
' throws where they do not, except for an empty bulk data block, whose element size it adapts.
Imports UPK.Utils.Adapters
Imports UPK.Utils.BinaryExports
Imports UPK.Utils.IO
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.Meshes
Imports UPK.Utils.PackageProfiles

Namespace Core.Meshes.Skeletals

    Partial Public Class FStaticLODModel
        Inherits FileDataBase

        ''' <summary>
        ''' Binary data: prior to release 32
        ''' </summary>
        Public Property UnknownInt32BeforeLodSections As Int32

        ''' <summary>
        ''' Binary data
        ''' </summary>
        Public Property Sections As TArray(Of FSkelMeshSection)

        ''' <summary>
        ''' Binary data
        ''' </summary>
        Public Property IndexBuffer As FSkelIndexBuffer

        ''' <summary>
        ''' Binary data: release 69 only
        ''' </summary>
        Public Property ExtraTriangleIndices As TArray(Of UInt16ArrayItem)

        ''' <summary>
        ''' Binary data: not used in release 62
        ''' </summary>
        Public Property UsedBones As TArray(Of Int16ArrayItem)

        ''' <summary>
        ''' Binary data: release 62 only
        ''' </summary>
        Public Property UsedBonesAsByte As TArray(Of ByteArrayItem)

        ''' <summary>
        ''' Binary data: release 69 to 111
        ''' </summary>
        ''' <remarks>
        ''' Unknown half of float value array
        ''' </remarks>
        Public Property F74 As TArray(Of ByteArrayItem)

        ''' <summary>
        ''' Binary data: prior to release 111
        ''' </summary>
        Public Property Chunks As TArray(Of FSkelMeshChunk)

        ''' <summary>
        ''' Binary data: release 126 and 137
        ''' </summary>
        Public Property F80Int32 As Int32

        ''' <summary>
        ''' Binary data: Release 53 and 126 to 137
        ''' </summary>
        Public Property NumVertices As Int32

        ''' <summary>
        ''' Binary data
        ''' </summary>
        Public Property Edges As TArray(Of FEdge)

        ''' <summary>
        ''' Binary data: prior to 111
        ''' </summary>
        Public Property F24ByteArray As TArray(Of ByteArrayItem)

        ''' <summary>
        ''' Binary data: release 130, 131 and 134 to 137
        ''' </summary>
        Public Property F24Int16Array As TArray(Of Int16ArrayItem)

        ''' <summary>
        ''' Binary data: release 135
        ''' </summary>
        Public Property F24Int32Array As TArray(Of Int32ArrayItem)

        ''' <summary>
        ''' Read only when the profile's BulkDataElementSize is nonzero, and that size is copied
        ''' into ElementSize before reading; Port may change it while the block holds no elements.
        ''' </summary>
        Public Property BulkData As FByteBulkData
        ''' <summary>
        ''' Present only when the profile has HasExtraFByteBulkData; it is read right after BulkData
        ''' with default element settings.
        ''' </summary>
        Public Property BulkData2 As FByteBulkData

        ''' <summary>
        ''' Release 69 or higher
        ''' </summary>
        Public Property NumUVSets As Int32

        ''' <summary>
        ''' Vertex buffer whose Verts list is indexed by the chunk vertex ranges in
        ''' GetVertexBoneWeights; it stays Nothing for profiles without HasGPUSkin, and then no bone
        ''' weights are exported.
        ''' </summary>
        Public Property GPUSkin As FSkeletalMeshVertexBuffer

        ''' <summary>
        ''' Read and written right after GPUSkin when the profile has HasFMesh3Unk4_MKAfterGPUSkin;
        ''' LoadGeometry leaves it unchanged.
        ''' </summary>
        Public Property UnkA8 As TArray(Of FMesh3Unk4_MK)

        ''' <summary>
        ''' Needs both the profile flag HasPropertyBasedVertexColors and bHasVertexColorsProp to be
        ''' true; otherwise it is neither read, written nor counted in the size.
        ''' </summary>
        Public Property VertexColor As TBulkArray(Of FColor)

        ''' <summary>
        ''' Binary data: release 126 or higher
        ''' </summary>
        Public Property ExtraVertexInfluences As TArray(Of FSkeletalMeshVertexInfluences)
        ''' <summary>
        ''' Second index buffer for profiles with HasIndexBuffer2; LoadGeometry empties it instead
        ''' of filling it from the import.
        ''' </summary>
        Public Property IndexBuffer2 As FSkelIndexBuffer

        ''' <summary>
        ''' Read and written right after UnkA8 when the profile has HasFTRMeshUnkStream;
        ''' LoadGeometry leaves it unchanged.
        ''' </summary>
        Public Property FTRMeshUnkStream As FTRMeshUnkStream

        ''' <summary>
        ''' Binary data: release 44
        ''' </summary>
        Public Property UnknownInt32AfterBulkData As Int32
        ''' <summary>
        ''' Must be set before ReadData runs, because it decides whether VertexColor is read;
        ''' ReadData never sets it, and WriteData and GetCalculatedLocalDataSize must see the same
        ''' value.
        ''' </summary>
        Public Property bHasVertexColorsProp As Boolean
        ''' <summary>
        ''' Extra bone weights looked up by global vertex index in GetVertexBoneWeights;
        ''' LoadGeometry fills it with weight slots 4 and 5 of each imported weight record.
        ''' </summary>
        Public Property ExtraBoneWeightArray As TArray(Of ExtraBoneWeights)

        Public ReadOnly Property MaxTriangleIndex As UInt32
            Get
                ' Returns 0 when no index buffer has been read instead of failing on Nothing.
                Return If(IndexBuffer Is Nothing, 0UI, IndexBuffer.MaxTriangleIndex)
            End Get
        End Property

        ''' <summary>
        ''' Only the bulk data blocks carry offsets in this object; each is updated only when the
        ''' profile says it exists, so a block that ReadData never created is not touched.
        ''' </summary>
        Public Sub UpdateLocalDataOffsets(increment As Int64, minOffset As Int64?, package As IPackageAdapter)
            'Skip or update offset for bulk data
            If package.Profile.Mesh.FStaticLODModel.BulkDataElementSize <> 0 Then BulkData.UpdateLocalDataOffsets(increment, minOffset, package)
            If package.Profile.Mesh.FStaticLODModel.HasExtraFByteBulkData Then BulkData2.UpdateLocalDataOffsets(increment, minOffset, package)
        End Sub

        ''' <summary>
        ''' LoadGeometry calls this after a size change; each bulk block is shifted only when the
        ''' profile has it, and the base implementation then runs as well.
        ''' </summary>
        Public Overrides Sub ShiftLocalOffsets(increment As Int64, profile As IPackageProfile)
            'Skip or shift bulk data instead of updating offset like other data structures
            '  as the offset addresses the end of the data, not the beginning like other data structures
            If profile.Mesh.FStaticLODModel.BulkDataElementSize <> 0 Then BulkData.ShiftLocalOffsets(increment, profile)
            If profile.Mesh.FStaticLODModel.HasExtraFByteBulkData Then BulkData2.ShiftLocalOffsets(increment, profile)

            MyBase.ShiftLocalOffsets(increment, profile)
        End Sub

        ''' <summary>
        ''' Collects offset records from the bulk data blocks present under this profile only; the
        ''' list is empty when the profile has neither block.
        ''' </summary>
        Public Overrides Function GetLocalOffsetRecords(profile As IPackageProfile) As IEnumerable(Of ILocalOffsetRecord)
            Dim records As New List(Of ILocalOffsetRecord)

            If profile.Mesh.FStaticLODModel.BulkDataElementSize <> 0 Then records.AddRange(BulkData.GetLocalOffsetRecords(profile))
            If profile.Mesh.FStaticLODModel.HasExtraFByteBulkData Then records.AddRange(BulkData2.GetLocalOffsetRecords(profile))

            Return records
        End Function

        ''' <summary>
        ''' Returns an empty message list when the layouts match and otherwise throws. Some checks
        ''' are one-sided: a field the source has but the target drops passes, because WriteData
        ''' then skips it, while a field the target needs but this object never read throws.
        ''' </summary>
        Public Overrides Function Port(originalProfile As IPackageProfile, targetProfile As IPackageProfile) As IEnumerable(Of String)
            Dim oldLodInfo = originalProfile.Mesh.FStaticLODModel
            Dim lodInfo = targetProfile.Mesh.FStaticLODModel

            'NOTE: Throwing exceptions for data port limitations
            If oldLodInfo.HasExtraTriangleIndices <> lodInfo.HasExtraTriangleIndices Then ThrowPortUnsupportedException(originalProfile, targetProfile, "HasF68UInt16Array")
            ' Each check compares one layout flag of the two profiles; a mismatch throws through
            ' ThrowPortUnsupportedException with a label naming the field.
            If oldLodInfo.HasUsedBonesAsByte <> lodInfo.HasUsedBonesAsByte Then ThrowPortUnsupportedException(originalProfile, targetProfile, "HasUsedBonesAsByte")
            If oldLodInfo.HasF74ByteArray <> lodInfo.HasF74ByteArray Then ThrowPortUnsupportedException(originalProfile, targetProfile, "HasF74ByteArray")
            If oldLodInfo.HasChunks <> lodInfo.HasChunks Then ThrowPortUnsupportedException(originalProfile, targetProfile, "HasChunks")
            If oldLodInfo.HasF80Int32 <> lodInfo.HasF80Int32 Then ThrowPortUnsupportedException(originalProfile, targetProfile, "HasF80Int32")
            If oldLodInfo.HasNumVertices <> lodInfo.HasNumVertices Then ThrowPortUnsupportedException(originalProfile, targetProfile, "HasNumVertices")
            If oldLodInfo.HasEdges <> lodInfo.HasEdges Then ThrowPortUnsupportedException(originalProfile, targetProfile, "HasEdges")
            If oldLodInfo.F24ArrayItemSize <> lodInfo.F24ArrayItemSize Then ThrowPortUnsupportedException(originalProfile, targetProfile, "F24ArrayItemSize")
            ' Element sizes may differ only when the source has bulk data and it holds no
            ' elements; the empty block then just takes the target size. E.g. old size 4, new size
            ' 8, ElementCount 0 gives ElementSize 8, while ElementCount 3 throws. Old size 0 means
            ' no block was read, so it throws.
            If oldLodInfo.BulkDataElementSize <> lodInfo.BulkDataElementSize Then
                If oldLodInfo.BulkDataElementSize = 0 Then
                    ThrowPortUnsupportedException(originalProfile, targetProfile, "BulkDataElementSize")
                ElseIf BulkData.ElementCount = 0 Then
                    BulkData.ElementSize = lodInfo.BulkDataElementSize
                Else
                    ThrowPortUnsupportedException(originalProfile, targetProfile, "BulkDataElementSize")
                End If
            End If
            ' One-sided: losing the extra bulk block is allowed, gaining it is not, because
            ' BulkData2 would be Nothing when written.
            If oldLodInfo.HasExtraFByteBulkData <> lodInfo.HasExtraFByteBulkData AndAlso lodInfo.HasExtraFByteBulkData Then ThrowPortUnsupportedException(originalProfile, targetProfile, "HasExtraFByteBulkData")
            If oldLodInfo.HasGPUSkin <> lodInfo.HasGPUSkin Then ThrowPortUnsupportedException(originalProfile, targetProfile, "HasGPUSkin")
            If oldLodInfo.HasFMesh3Unk4_MKAfterGPUSkin <> lodInfo.HasFMesh3Unk4_MKAfterGPUSkin AndAlso lodInfo.HasFMesh3Unk4_MKAfterGPUSkin Then ThrowPortUnsupportedException(originalProfile, targetProfile, "HasFMesh3Unk4_MKAfterGPUSkin")
            If oldLodInfo.HasFTRMeshUnkStream <> lodInfo.HasFTRMeshUnkStream Then ThrowPortUnsupportedException(originalProfile, targetProfile, "HasFTRMeshUnkStream")
            If oldLodInfo.HasPropertyBasedVertexColors <> lodInfo.HasPropertyBasedVertexColors Then ThrowPortUnsupportedException(originalProfile, targetProfile, "HasPropertyBasedVertexColors")
            ' Same one-sided rule for these trailing optional fields: a target without them simply
            ' writes less.
            If oldLodInfo.HasExtraVertexInfluences <> lodInfo.HasExtraVertexInfluences AndAlso lodInfo.HasExtraVertexInfluences Then ThrowPortUnsupportedException(originalProfile, targetProfile, "HasExtraVertexInfluences")
            If oldLodInfo.HasIndexBuffer2 <> lodInfo.HasIndexBuffer2 AndAlso lodInfo.HasIndexBuffer2 Then ThrowPortUnsupportedException(originalProfile, targetProfile, "HasExtraIndexBuffer")
            If oldLodInfo.HasExtraBoneWeightArray <> lodInfo.HasExtraBoneWeightArray AndAlso lodInfo.HasExtraBoneWeightArray Then ThrowPortUnsupportedException(originalProfile, targetProfile, "HasIntArrayAfterExtraIndexBuffer")

            ' No messages are produced here; every incompatibility surfaces as an exception above.
            Return {}
        End Function

#Region "Geometry"
        Public Function GetMaxVertexWeightCount(profile As IPackageProfile) As Int32
            ' Largest MaxInfluences over all chunks, or 0 for profiles without chunks.
            Return If(profile.Mesh.FStaticLODModel.HasChunks, Chunks.Items.Max(Function(x) x.MaxInfluences), 0)
        End Function

        ''' <summary>
        ''' Replaces this LOD's geometry in place from imported data. The import's section count
        ''' drives both Sections and Chunks: extras are cut off and missing ones are cloned from the
        ''' first existing item, so at least one must exist when the import has more. Chunks are
        ''' loaded before GPUSkin and ExtraBoneWeightArray because they return the weights both
        ''' consume.
        ''' </summary>
        Public Sub LoadGeometry(value As IExtendedGeometryData, boneMap As IBoneMap, profile As IPackageProfile)
            ' The part before the bulk data is measured now and again at the end; the difference
            ' is used to shift the bulk data offsets.
            Dim serialSizeBeforeChanges = GetCalculatedLocalDataSizeBeforeBulkData(profile)

            'Sections
            If Sections.Items.Count > value.SectionTriangleCounts.Count Then
                ' E.g. 5 stored sections and 3 imported: the first 3 are kept and the other 2 are
                ' dropped.
                Dim limitedSections = Sections.Items.Take(value.SectionTriangleCounts.Count).ToArray()
                Sections.ReplaceItems(limitedSections, profile)
            ElseIf Sections.Items.Count < value.SectionTriangleCounts.Count Then
                Dim sectionAddCount = value.SectionTriangleCounts.Count - Sections.Items.Count
                ' Clones of the first section act as templates whose fields LoadGeometry
                ' overwrites below; with 2 stored and 4 imported, two clones of section 0 are
                ' appended. First throws when there is no section to copy.
                Dim referenceSection = Sections.Items.First()
                For i = 0 To sectionAddCount - 1
                    Dim newSection = referenceSection.Clone()
                    Sections.AddItem(newSection)
                Next
            End If

            ' Section i is loaded from import section i, which works because the resizing above
            ' made the counts equal.
            For i = 0 To value.SectionTriangleCounts.Count - 1
                Sections.Items(i).LoadGeometry(value, i)
            Next

            'Chunks
            If Chunks.Items.Count > value.SectionTriangleCounts.Count Then
                Dim limitedChunks = Chunks.Items.Take(value.SectionTriangleCounts.Count).ToArray()
                Chunks.ReplaceItems(limitedChunks, profile)
            ElseIf Chunks.Items.Count < value.SectionTriangleCounts.Count Then
                Dim chunkAddCount = value.SectionTriangleCounts.Count - Chunks.Items.Count
                ' Chunks follow the same resizing rule as sections, cloning the first chunk for
                ' any that are missing.
                Dim referenceChunk = Chunks.Items.First()
                For i = 0 To chunkAddCount - 1
                    Dim newChunk = referenceChunk.Clone()
                    Chunks.AddItem(newChunk)
                Next
            End If

            Dim chunkWeights As New List(Of ChunkIndexedWeights)
            For i = 0 To value.SectionTriangleCounts.Count - 1
                ' Chunk i loads from import section i and returns weight records, appended in
                ' chunk order to one combined list.
                Dim weights = Chunks.Items(i).LoadGeometry(value, i, boneMap, profile)
                chunkWeights.AddRange(weights)
            Next

            'Triangle indices
            IndexBuffer.LoadGeometry(value, profile)
            ' Extra indices are refreshed only when the array already holds items; an absent or
            ' empty array stays as it is. Each triangle index becomes one UInt16ArrayItem.
            If ExtraTriangleIndices IsNot Nothing AndAlso ExtraTriangleIndices.Count > 0 Then
                ExtraTriangleIndices.ReplaceItems(value.TriangleIndices.Select(Function(x) New UInt16ArrayItem(x)).ToArray(), profile)
            End If

            'UsedBones
            If UsedBonesAsByte IsNot Nothing Then UsedBonesAsByte.ReplaceItems(boneMap.IndexToBoneName.Keys.OrderBy(Function(x) x).Select(Function(x) New ByteArrayItem(x)), profile)
            ' Whichever bone list ReadData created gets the bone map's indices in ascending order;
            ' e.g. keys {7, 2, 5} are stored as 2, 5, 7.
            If UsedBones IsNot Nothing Then UsedBones.ReplaceItems(boneMap.IndexToBoneName.Keys.OrderBy(Function(x) x).Select(Function(x) New Int16ArrayItem(x)), profile)
            ' One default item per triangle: 36 triangle indices give 12 items, and integer
            ' division drops any leftover indices.
            If F74 IsNot Nothing Then F74.ReplaceItems(Enumerable.Repeat(New ByteArrayItem(), value.TriangleIndices.Count \ 3), profile)

            'Edges
            NumVertices = value.Vertices.Count
            ' Edges are recomputed from the imported geometry; NumVertices above is set from the
            ' vertex count whether or not the profile writes it.
            If Edges IsNot Nothing Then Edges.ReplaceItems(value.GetEdges(), profile)

            'GPUSkin
            If GPUSkin IsNot Nothing Then GPUSkin.LoadGeometry(value, chunkWeights, profile)

            'Colors
            If VertexColor IsNot Nothing Then VertexColor.ReplaceItems(value.VertexColors, profile)

            ' Extra influences are reset to a new empty array and the second index buffer is
            ' emptied, so neither keeps entries from the previous geometry.
            If ExtraVertexInfluences IsNot Nothing Then ExtraVertexInfluences = New TArray(Of FSkeletalMeshVertexInfluences)()
            If IndexBuffer2 IsNot Nothing Then IndexBuffer2.ClearIndices()


            If ExtraBoneWeightArray IsNot Nothing Then
                Dim extraWeightList As New List(Of ExtraBoneWeights)
                ' Extra weights are produced only when some record reports HasWeights(4); then
                ' every record contributes its bone indices and weights for slots 4 and 5,
                ' otherwise the array is replaced with no items.
                If chunkWeights.Any(Function(x) x.HasWeights(4)) Then
                    For Each chunk In chunkWeights
                        Dim extraWeight As New ExtraBoneWeights(chunk.GetBoneChunkIndices(4, 5), chunk.GetBoneWeights(4, 5))
                        extraWeightList.Add(extraWeight)
                    Next
                End If

                ExtraBoneWeightArray.ReplaceItems(extraWeightList, profile)
            End If

            'For reimporting, the algorithm makes no promises about maintaining the size.
            Dim serialSizeDifference = GetCalculatedLocalDataSizeBeforeBulkData(profile) - serialSizeBeforeChanges

            ' A positive difference means the part before the bulk data grew; e.g. 1200 bytes
            ' before and 1260 after shifts the offsets by 60.
            If serialSizeDifference <> 0 Then ShiftLocalOffsets(serialSizeDifference, profile)
        End Sub

        ''' <summary>
        ''' Builds plain geometry: triangle counts per section, triangles from IndexBuffer, and
        ''' vertices from GPUSkin when present. Each section's vertex count is the span between its
        ''' smallest and largest index, which counts every vertex in that range, used or not.
        ''' </summary>
        Public Function GetGeometryData() As IGeometryData
            Dim value As New GeometryData()

            value.SectionTriangleCounts = Sections.Items.Select(Function(x) x.NumTriangles).ToArray()

            value.MergeGeometry(IndexBuffer.GetGeometryData())

            If GPUSkin IsNot Nothing Then
                value.MergeGeometry(GPUSkin.GetGeometryData())
            End If

            Dim sectionVertexCounts As New List(Of Int32)

            For sectionIndex = 0 To Sections.Count - 1
                ' Triangles of earlier sections give this section's start in the flat index list:
                ' with sections of 10 and 4 triangles, section 1 starts at index 30 and takes 12
                ' indices.
                Dim triangleOffset = Sections.Items.Take(sectionIndex).Sum(Function(x) x.NumTriangles)
                Dim sectionTriangleIndices = value.TriangleIndices.Skip(triangleOffset * 3).Take(Sections.Items(sectionIndex).NumTriangles * 3).ToArray()
                Dim minIndex = Enumerable.Min(sectionTriangleIndices)
                Dim maxIndex = Enumerable.Max(sectionTriangleIndices)
                ' E.g. indices ranging from 20 to 35 give 35 - 20 + 1 = 16 vertices.
                Dim vertexCount = maxIndex - minIndex + 1
                sectionVertexCounts.Add(vertexCount)
            Next

            value.SectionVertexCounts = sectionVertexCounts

            Return value
        End Function

        ''' <summary>
        ''' Adds vertex attributes and bone weights from GPUSkin, and colors when any were loaded;
        ''' without GPUSkin the result holds no weights and bones is not used.
        ''' </summary>
        Public Function GetExtendedGeometryData(bones As IEnumerable(Of IBone)) As IExtendedGeometryData
            Dim value As New ExtendedGeometryData()

            If GPUSkin IsNot Nothing Then
                value.MergeGeometry(GPUSkin.GetExtendedGeometryData())

                ' Weights are built only here because GetVertexBoneWeights reads GPUSkin.Verts.
                value.VertexBoneWeights = GetVertexBoneWeights(bones)
            End If

            If VertexColor IsNot Nothing AndAlso VertexColor.Count > 0 Then
                ' Colors are copied only when there is at least one; otherwise VertexColors keeps
                ' its default.
                value.VertexColors = VertexColor.Items
            End If

            Return value
        End Function

        ''' <summary>
        ''' Maps each vertex index to its weights, merged per bone name. Each chunk owns the
        ''' vertices from its FirstVertex up to the next chunk's FirstVertex minus one, the last
        ''' chunk running to the end of the vertex list; chunk-local bone indices are turned into
        ''' names through the chunk's bone list and bones.
        ''' </summary>
        Private Function GetVertexBoneWeights(bones As IEnumerable(Of IBone)) As IReadOnlyDictionary(Of Int32, IEnumerable(Of IWeighedVertex))
            Dim weights As New Dictionary(Of Int32, IEnumerable(Of IWeighedVertex))
            ' Extra weights count only when the array has entries; they are then looked up by the
            ' same global vertex index as the vertex buffer.
            Dim hasExtraWeight = ExtraBoneWeightArray IsNot Nothing AndAlso ExtraBoneWeightArray.Count > 0

            Dim allVertices = GPUSkin.Verts
            For chunkIndex = 0 To Chunks.Count - 1
                Dim chunk = Chunks.Items(chunkIndex)

                ' Entry k is the name of this chunk's k-th bone; a vertex's BoneIndices refer to
                ' these positions, not to the full bone list.
                Dim bonesMap = chunk.Bones.Items.Select(Function(x) bones(x.Value).Name).ToArray()

                ' E.g. chunks starting at 0 and 120 with 200 vertices: chunk 0 covers 0 to 119 and
                ' chunk 1 covers 120 to 199.
                For vertexIndex = chunk.FirstVertex To If(chunkIndex < Chunks.Count - 1, Chunks.Items(chunkIndex + 1).FirstVertex - 1, allVertices.Count - 1)
                    Dim vert = allVertices(vertexIndex)
                    Dim localWeights As New Dictionary(Of String, UE3WeighedVertex)

                    ' Four weight slots per vertex; a slot with weight 0 is skipped, so its bone
                    ' index is never looked up.
                    For i = 0 To 3
                        Dim weight = vert.BoneWeights(i)
                        If weight = 0 Then Continue For

                        Dim boneName = bonesMap(vert.BoneIndices(i))
                        Dim weighedVertex = New UE3WeighedVertex(vertexIndex, boneName, weight)
                        AddWeight(localWeights, weighedVertex)
                    Next

                    If hasExtraWeight Then
                        Dim extraWeight = ExtraBoneWeightArray.Items(vertexIndex)

                        ' Two extra slots, giving up to six influences per vertex.
                        For i = 0 To 1
                            Dim weight = extraWeight.BoneWeights(i)
                            If weight = 0 Then Continue For

                            Dim boneName = bonesMap(extraWeight.BoneIndices(i))
                            Dim weighedVertex = New UE3WeighedVertex(vertexIndex, boneName, weight)
                            AddWeight(localWeights, weighedVertex)
                        Next
                    End If

                    ' A vertex whose weights are all zero gets no entry in the result.
                    If localWeights.Any() Then
                        weights.Add(vertexIndex, localWeights.Values)
                    End If
                Next
            Next

            Return weights
        End Function

        ''' <summary>
        ''' When two slots of one vertex name the same bone, the later weight is added to the
        ''' existing entry through its AddWeight instead of creating a duplicate key.
        ''' </summary>
        Private Sub AddWeight(weights As Dictionary(Of String, UE3WeighedVertex), value As UE3WeighedVertex)
            If weights.ContainsKey(value.BoneName) Then
                weights(value.BoneName).AddWeight(value.BoneWeightByte)
            Else
                weights.Add(value.BoneName, value)
            End If
        End Sub
#End Region

#Region "I/O"
        Protected Overrides Sub ReadData(reader As IUBinaryReader, profile As IPackageProfile)
            ' Unsupported profiles are rejected before any byte is read, using the profile's own
            ' message.
            If Not profile.Mesh.FStaticLODModel.IsSupported Then Throw New NotSupportedException(profile.Mesh.FStaticLODModel.UnsupportedProfileMessage)

            If profile.Mesh.FStaticLODModel.HasUnknownInt32BeforeLodSections Then UnknownInt32BeforeLodSections = reader.ReadInt32(IODataType.Any)

            ' Fields are read in the fixed order the profile dictates; each optional field is
            ' created only when its flag is set, so absent fields stay Nothing.
            Sections = New TArray(Of FSkelMeshSection)()
            Sections.Read(reader, profile)

            IndexBuffer = New FSkelIndexBuffer()
            IndexBuffer.Read(reader, profile)

            If profile.Mesh.FStaticLODModel.HasExtraTriangleIndices Then
                ExtraTriangleIndices = New TArray(Of UInt16ArrayItem)()
                ExtraTriangleIndices.Read(reader, profile)
            End If

            ' Exactly one of the two bone lists is read; the other stays Nothing, which
            ' LoadGeometry relies on to update only the present one.
            If profile.Mesh.FStaticLODModel.HasUsedBonesAsByte Then
                UsedBonesAsByte = New TArray(Of ByteArrayItem)()
                UsedBonesAsByte.Read(reader, profile)
            Else
                UsedBones = New TArray(Of Int16ArrayItem)()
                UsedBones.Read(reader, profile)
            End If

            If profile.Mesh.FStaticLODModel.HasF74ByteArray Then
                F74 = New TArray(Of ByteArrayItem)()
                F74.Read(reader, profile)
            End If

            If profile.Mesh.FStaticLODModel.HasChunks Then
                Chunks = New TArray(Of FSkelMeshChunk)()
                Chunks.Read(reader, profile)
            End If

            If profile.Mesh.FStaticLODModel.HasF80Int32 Then F80Int32 = reader.ReadInt32(IODataType.Any)

            '53 and 126-137
            If profile.Mesh.FStaticLODModel.HasNumVertices Then NumVertices = reader.ReadInt32(IODataType.Any)

            If profile.Mesh.FStaticLODModel.HasEdges Then
                Edges = New TArray(Of FEdge)()
                Edges.Read(reader, profile)
            End If

            ' F24ArrayItemSize picks the element width: 1, 2 or 4 fill the matching array, 0 means
            ' no array, and any other value throws.
            Select Case profile.Mesh.FStaticLODModel.F24ArrayItemSize
                Case 1
                    F24ByteArray = New TArray(Of ByteArrayItem)()
                    F24ByteArray.Read(reader, profile)
                Case 2
                    F24Int16Array = New TArray(Of Int16ArrayItem)()
                    F24Int16Array.Read(reader, profile)
                Case 4
                    F24Int32Array = New TArray(Of Int32ArrayItem)()
                    F24Int32Array.Read(reader, profile)
                Case 0   ' No array
                Case Else
                    Throw New NotSupportedException($"Unsupported F24ArrayItemSize {profile.Mesh.FStaticLODModel.F24ArrayItemSize}")
            End Select

            If profile.Mesh.FStaticLODModel.BulkDataElementSize <> 0 Then
                ' The element size comes from the profile and must be set before reading.
                BulkData = New FByteBulkData() With {.ElementSize = profile.Mesh.FStaticLODModel.BulkDataElementSize}
                BulkData.Read(reader, profile)
            End If

            If profile.Mesh.FStaticLODModel.HasExtraFByteBulkData Then
                BulkData2 = New FByteBulkData()
                BulkData2.Read(reader, profile)
            End If

            '44
            If profile.Mesh.FStaticLODModel.HasUnknownInt32AfterBulkData Then UnknownInt32AfterBulkData = reader.ReadInt32(IODataType.Any)

            '62 or later
            If profile.Mesh.FStaticLODModel.HasNumUVSets Then
                NumUVSets = reader.ReadInt32(IODataType.Any)
            Else
                ' Profiles without the field default to one UV set; WriteData then writes nothing
                ' for it.
                NumUVSets = 1
            End If

            If profile.Mesh.FStaticLODModel.HasGPUSkin Then
                GPUSkin = New FSkeletalMeshVertexBuffer()
                GPUSkin.Read(reader, profile)
            End If

            If profile.Mesh.FStaticLODModel.HasFMesh3Unk4_MKAfterGPUSkin Then
                UnkA8 = New TArray(Of FMesh3Unk4_MK)()
                UnkA8.Read(reader, profile)
            End If

            If profile.Mesh.FStaticLODModel.HasFTRMeshUnkStream Then
                FTRMeshUnkStream = New FTRMeshUnkStream
                FTRMeshUnkStream.Read(reader, profile)
            End If

            'VertexColor
            If profile.Mesh.FStaticLODModel.HasPropertyBasedVertexColors AndAlso bHasVertexColorsProp Then
                VertexColor = New TBulkArray(Of FColor)()
                VertexColor.Read(reader, profile)
            End If

            If profile.Mesh.FStaticLODModel.HasExtraVertexInfluences Then
                ExtraVertexInfluences = New TArray(Of FSkeletalMeshVertexInfluences)()
                ExtraVertexInfluences.Read(reader, profile)
            End If

            If profile.Mesh.FStaticLODModel.HasIndexBuffer2 Then
                IndexBuffer2 = New FSkelIndexBuffer()
                IndexBuffer2.Read(reader, profile)
            End If

            If profile.Mesh.FStaticLODModel.HasExtraBoneWeightArray Then
                ExtraBoneWeightArray = New TArray(Of ExtraBoneWeights)()
                ExtraBoneWeightArray.Read(reader, profile)
            End If
        End Sub

        ''' <summary>
        ''' Mirrors ReadData field by field under the same flags and order. Precondition: every
        ''' field whose flag is set must be non-Nothing, as it is after ReadData with the same
        ''' profile.
        ''' </summary>
        Protected Overrides Sub WriteData(writer As IUBinaryWriter, profile As IPackageProfile)
            If Not profile.Mesh.FStaticLODModel.IsSupported Then Throw New NotSupportedException(profile.Mesh.FStaticLODModel.UnsupportedProfileMessage)

            If profile.Mesh.FStaticLODModel.HasUnknownInt32BeforeLodSections Then writer.WriteInt32(UnknownInt32BeforeLodSections)

            Sections.Write(writer, profile)
            IndexBuffer.Write(writer, profile)

            If profile.Mesh.FStaticLODModel.HasExtraTriangleIndices Then ExtraTriangleIndices.Write(writer, profile)

            If profile.Mesh.FStaticLODModel.HasUsedBonesAsByte Then
                UsedBonesAsByte.Write(writer, profile)
            Else
                UsedBones.Write(writer, profile)
            End If
            If profile.Mesh.FStaticLODModel.HasF74ByteArray Then F74.Write(writer, profile)
            If profile.Mesh.FStaticLODModel.HasChunks Then Chunks.Write(writer, profile)
            If profile.Mesh.FStaticLODModel.HasF80Int32 Then writer.WriteInt32(F80Int32)
            '53 and 126-137
            If profile.Mesh.FStaticLODModel.HasNumVertices Then writer.WriteInt32(NumVertices)
            If profile.Mesh.FStaticLODModel.HasEdges Then Edges.Write(writer, profile)

            Select Case profile.Mesh.FStaticLODModel.F24ArrayItemSize
                Case 1
                    F24ByteArray.Write(writer, profile)
                Case 2
                    F24Int16Array.Write(writer, profile)
                Case 4
                    F24Int32Array.Write(writer, profile)
                Case 0
                    'No array
                Case Else
                    Throw New NotSupportedException($"Unsupported F24ArrayItemSize {profile.Mesh.FStaticLODModel.F24ArrayItemSize}")
            End Select

            If profile.Mesh.FStaticLODModel.BulkDataElementSize <> 0 Then
                BulkData.Write(writer, profile)
            End If
            '23 to 29
            If profile.Mesh.FStaticLODModel.HasExtraFByteBulkData Then BulkData2.Write(writer, profile)

            If profile.Mesh.FStaticLODModel.HasUnknownInt32AfterBulkData Then writer.WriteInt32(UnknownInt32AfterBulkData)
            '62 or later
            If profile.Mesh.FStaticLODModel.HasNumUVSets Then writer.WriteInt32(NumUVSets)

            If profile.Mesh.FStaticLODModel.HasGPUSkin Then GPUSkin.Write(writer, profile)
            If profile.Mesh.FStaticLODModel.HasFMesh3Unk4_MKAfterGPUSkin Then UnkA8.Write(writer, profile)
            If profile.Mesh.FStaticLODModel.HasFTRMeshUnkStream Then FTRMeshUnkStream.Write(writer, profile)

            If profile.Mesh.FStaticLODModel.HasPropertyBasedVertexColors AndAlso bHasVertexColorsProp Then VertexColor.Write(writer, profile)

            If profile.Mesh.FStaticLODModel.HasExtraVertexInfluences Then ExtraVertexInfluences.Write(writer, profile)
            If profile.Mesh.FStaticLODModel.HasIndexBuffer2 Then IndexBuffer2.Write(writer, profile)
            If profile.Mesh.FStaticLODModel.HasExtraBoneWeightArray Then ExtraBoneWeightArray.Write(writer, profile)
        End Sub
#End Region

#Region "Serial size"
        ''' <summary>
        ''' Sums the serialized sizes of every field before BulkData, following the same flags and
        ''' order as ReadData, with each fixed Int32 counting 4 bytes. LoadGeometry compares this
        ''' value before and after its changes.
        ''' </summary>
        Private Function GetCalculatedLocalDataSizeBeforeBulkData(profile As IPackageProfile) As Int64
            Dim size As Int64 = 0

            If profile.Mesh.FStaticLODModel.HasUnknownInt32BeforeLodSections Then size += 4 'Int32

            size += Sections.GetCalculatedLocalDataSize(profile)
            size += IndexBuffer.GetCalculatedLocalDataSize(profile)

            If profile.Mesh.FStaticLODModel.HasExtraTriangleIndices Then
                size += ExtraTriangleIndices.GetCalculatedLocalDataSize(profile)
            End If

            If profile.Mesh.FStaticLODModel.HasUsedBonesAsByte Then
                size += UsedBonesAsByte.GetCalculatedLocalDataSize(profile)
            Else
                size += UsedBones.GetCalculatedLocalDataSize(profile)
            End If

            If profile.Mesh.FStaticLODModel.HasF74ByteArray Then size += F74.GetCalculatedLocalDataSize(profile)

            If profile.Mesh.FStaticLODModel.HasChunks Then
                size += Chunks.GetCalculatedLocalDataSize(profile)
            End If

            If profile.Mesh.FStaticLODModel.HasF80Int32 Then size += 4 'Int32
            '53 and 126
            If profile.Mesh.FStaticLODModel.HasNumVertices Then size += 4 'Int32
            If profile.Mesh.FStaticLODModel.HasEdges Then
                size += Edges.GetCalculatedLocalDataSize(profile)
            End If

            Select Case profile.Mesh.FStaticLODModel.F24ArrayItemSize
                Case 1
                    size += F24ByteArray.GetCalculatedLocalDataSize(profile)
                Case 2
                    size += F24Int16Array.GetCalculatedLocalDataSize(profile)
                Case 4
                    size += F24Int32Array.GetCalculatedLocalDataSize(profile)
                Case 0
                    'No array
                Case Else
                    Throw New NotSupportedException($"Unsupported F24ArrayItemSize {profile.Mesh.FStaticLODModel.F24ArrayItemSize}")
            End Select

            Return size
        End Function

        ''' <summary>
        ''' Total serialized size: the part before the bulk data plus the bulk blocks and every
        ''' later field, each counted under the same flag that WriteData uses.
        ''' </summary>
        Public Overrides Function GetCalculatedLocalDataSize(profile As IPackageProfile) As Int64
            Dim size As Int64 = GetCalculatedLocalDataSizeBeforeBulkData(profile)

            If profile.Mesh.FStaticLODModel.BulkDataElementSize <> 0 Then size += BulkData.GetCalculatedLocalDataSize(profile)
            If profile.Mesh.FStaticLODModel.HasExtraFByteBulkData Then size += BulkData2.GetCalculatedLocalDataSize(profile)

            ' UnknownInt32AfterBulkData and NumUVSets are plain Int32 values of 4 bytes each.
            If profile.Mesh.FStaticLODModel.HasUnknownInt32AfterBulkData Then size += 4

            If profile.Mesh.FStaticLODModel.HasNumUVSets Then size += 4

            If profile.Mesh.FStaticLODModel.HasGPUSkin Then size += GPUSkin.GetCalculatedLocalDataSize(profile)
            If profile.Mesh.FStaticLODModel.HasFMesh3Unk4_MKAfterGPUSkin Then size += UnkA8.GetCalculatedLocalDataSize(profile)
            If profile.Mesh.FStaticLODModel.HasFTRMeshUnkStream Then size += FTRMeshUnkStream.GetCalculatedLocalDataSize(profile)

            If profile.Mesh.FStaticLODModel.HasPropertyBasedVertexColors AndAlso bHasVertexColorsProp Then size += VertexColor.GetCalculatedLocalDataSize(profile)

            If profile.Mesh.FStaticLODModel.HasExtraVertexInfluences Then size += ExtraVertexInfluences.GetCalculatedLocalDataSize(profile)
            If profile.Mesh.FStaticLODModel.HasIndexBuffer2 Then size += IndexBuffer2.GetCalculatedLocalDataSize(profile)
            If profile.Mesh.FStaticLODModel.HasExtraBoneWeightArray Then size += ExtraBoneWeightArray.GetCalculatedLocalDataSize(profile)

            Return size
        End Function
#End Region

    End Class

End Namespace
