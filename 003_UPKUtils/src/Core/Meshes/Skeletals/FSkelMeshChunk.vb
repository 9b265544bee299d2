' Reads, writes and sizes one skeletal mesh chunk whose optional fields are switched on or off by
' flags in the package profile, and rebuilds a chunk's bone list, counts and vertices from
' extended geometry. ReadData, WriteData and GetCalculatedLocalDataSize walk the same field order
' under the same flags, so a change to one must be mirrored in the other two. LoadGeometry fills
' Bones first, derives a bone-name-to-chunk-position table from it, and replaces RigidVerts and
' SoftVerts only at the end. Whether it builds any vertices depends on those arrays already
' holding items, which a Clone result provides by keeping at most one sample vertex of each kind.
Imports UPK.Utils.IO
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.Meshes
Imports UPK.Utils.PackageProfiles


Namespace Core.Meshes.Skeletals
    ''' <summary>
    ''' Fields are public properties, filled either from a package stream by ReadData or from
    ''' geometry by LoadGeometry.
    ''' </summary>
    Public Class FSkelMeshChunk
        Inherits FileDataBase
        Implements ISkeletalMeshChunk

        Public Sub New()
            MyBase.New
        End Sub


        ''' <summary>
        ''' The total matches what WriteData emits under the same profile: 4 bytes for FirstVertex,
        ''' each array's own computed size, and 4 bytes for each optional int32 that is enabled. For
        ''' example, with all four count flags on and the Unk flag off, the size is 20 plus the
        ''' sizes of RigidVerts, SoftVerts and Bones.
        ''' </summary>
        Public Overrides Function GetCalculatedLocalDataSize(profile As IPackageProfile) As Long
            Dim size As Long = 0

            ' FirstVertex (int32)
            size += 4

            ' RigidVerts (TArray<FRigidVertex>)
            size += Me.RigidVerts.GetCalculatedLocalDataSize(profile)

            ' SoftVerts (TArray<FSoftVertex>)
            size += Me.SoftVerts.GetCalculatedLocalDataSize(profile)

            ' Both Unk arrays sit under one flag, matching how they are read and written as a
            ' pair.
            If profile.Mesh.FSkelMeshChunk.HasFMesh3Unk4_MKArrayAfterSoftVerts Then
                ' Unk1C (TArray<FMesh3Unk4_MK>)
                size += Me.Unk1C.GetCalculatedLocalDataSize(profile)

                ' Unk28 (TArray<FMesh3Unk4_MK>)
                size += Me.Unk28.GetCalculatedLocalDataSize(profile)
            End If

            ' Bones (TArray<Int16Array>)
            size += Me.Bones.GetCalculatedLocalDataSize(profile)

            If profile.Mesh.FSkelMeshChunk.HasNumRigidVerts Then
                ' NumRigidVerts (int32)
                size += 4
            End If

            If profile.Mesh.FSkelMeshChunk.HasNumSoftVerts Then
                ' NumSoftVerts (int32)
                size += 4
            End If

            If profile.Mesh.FSkelMeshChunk.HasMaxInfluences Then
                ' MaxInfluences (int32)
                size += 4
            End If

            If profile.Mesh.FSkelMeshChunk.HasNumTexCoords Then
                ' NumTexCoords (int32)
                size += 4
            End If

            Return size
        End Function

        Protected Overrides Sub ReadData(
                reader As IUBinaryReader,
                profile As IPackageProfile)
            ' Unsupported profiles are rejected before anything is read, so the reader position is
            ' unchanged when the exception is raised.
            If Not profile.Mesh.FSkelMeshChunk.IsSupported Then
                Throw New NotSupportedException(profile.Mesh.FSkelMeshChunk.UnsupportedProfileMessage)
            End If

            ' FirstVertex (int32)
            Me.FirstVertex = reader.ReadInt32(IODataType.Any)

            ' RigidVerts (TArray<FRigidVertex>)
            Me.RigidVerts = New TArray(Of FRigidVertex)
            Me.RigidVerts.Read(reader, profile)

            ' SoftVerts (TArray<FSoftVertex>)
            Me.SoftVerts = New TArray(Of FSoftVertex)
            Me.SoftVerts.Read(reader, profile)

            ' With the flag off, Unk1C and Unk28 keep their current values, which is Nothing on a
            ' fresh instance.
            If profile.Mesh.FSkelMeshChunk.HasFMesh3Unk4_MKArrayAfterSoftVerts Then
                ' Unk1C (TArray<FMesh3Unk4_MK>)
                Me.Unk1C = New TArray(Of FMesh3Unk4_MK)
                Me.Unk1C.Read(reader, profile)

                ' Unk28 (TArray<FMesh3Unk4_MK>)
                Me.Unk28 = New TArray(Of FMesh3Unk4_MK)
                Me.Unk28.Read(reader, profile)
            End If

            ' Bones (TArray<Int16Array>)
            Me.Bones = New TArray(Of Int16ArrayItem)
            Me.Bones.Read(reader, profile)

            ' Without a stored count, NumRigidVerts falls back to the number of rigid vertices
            ' just read, so it holds a usable value under every profile.
            If profile.Mesh.FSkelMeshChunk.HasNumRigidVerts Then
                ' NumRigidVerts (int32)
                Me.NumRigidVerts = reader.ReadInt32(IODataType.Any)
            Else
                Me.NumRigidVerts = Me.RigidVerts.Count
            End If

            ' Same fallback as above, using the soft vertex array.
            If profile.Mesh.FSkelMeshChunk.HasNumSoftVerts Then
                ' NumSoftVerts (int32)
                Me.NumSoftVerts = reader.ReadInt32(IODataType.Any)
            Else
                Me.NumSoftVerts = Me.SoftVerts.Count
            End If

            ' MaxInfluences and NumTexCoords have no fallback; they keep their previous value, 0
            ' on a fresh instance, when the profile omits them.
            If profile.Mesh.FSkelMeshChunk.HasMaxInfluences Then
                ' MaxInfluences (int32)
                Me.MaxInfluences = reader.ReadInt32(IODataType.Any)
            End If

            If profile.Mesh.FSkelMeshChunk.HasNumTexCoords Then
                ' NumTexCoords (int32)
                Me.NumTexCoords = reader.ReadInt32(IODataType.Any)
            End If
        End Sub

        ''' <summary>
        ''' Counts are written as stored, not recomputed from the arrays, so they must already agree
        ''' with RigidVerts and SoftVerts.
        ''' </summary>
        Protected Overrides Sub WriteData(
                writer As IUBinaryWriter,
                profile As IPackageProfile)
            If Not profile.Mesh.FSkelMeshChunk.IsSupported Then
                Throw New NotSupportedException(profile.Mesh.FSkelMeshChunk.UnsupportedProfileMessage)
            End If

            ' FirstVertex (int32)
            writer.WriteInt32(Me.FirstVertex)

            ' RigidVerts (TArray<FRigidVertex>)
            Me.RigidVerts.Write(writer, profile)

            ' SoftVerts (TArray<FSoftVertex>)
            Me.SoftVerts.Write(writer, profile)

            ' Whenever this flag is on, Unk1C and Unk28 must be set before writing.
            If profile.Mesh.FSkelMeshChunk.HasFMesh3Unk4_MKArrayAfterSoftVerts Then
                ' Unk1C (TArray<FMesh3Unk4_MK>)
                Me.Unk1C.Write(writer, profile)

                ' Unk28 (TArray<FMesh3Unk4_MK>)
                Me.Unk28.Write(writer, profile)
            End If

            ' Bones (TArray<Int16Array>)
            Me.Bones.Write(writer, profile)

            If profile.Mesh.FSkelMeshChunk.HasNumRigidVerts Then
                ' NumRigidVerts (int32)
                writer.WriteInt32(Me.NumRigidVerts)
            End If

            If profile.Mesh.FSkelMeshChunk.HasNumSoftVerts Then
                ' NumSoftVerts (int32)
                writer.WriteInt32(Me.NumSoftVerts)
            End If

            If profile.Mesh.FSkelMeshChunk.HasMaxInfluences Then
                ' MaxInfluences (int32)
                writer.WriteInt32(Me.MaxInfluences)
            End If

            If profile.Mesh.FSkelMeshChunk.HasNumTexCoords Then
                ' NumTexCoords (int32)
                writer.WriteInt32(Me.NumTexCoords)
            End If
        End Sub

        ''' <summary>
        ''' Builds a template chunk rather than a full copy: FirstVertex, both vertex counts and
        ''' MaxInfluences stay 0, Bones is empty, and only NumTexCoords is carried over.
        ''' </summary>
        Public Function Clone() As FSkelMeshChunk
            Dim cloneData As New FSkelMeshChunk

            ' Clone single element of each vertex.
            cloneData.RigidVerts = New TArray(Of FRigidVertex)
            ' Keeping one vertex leaves the array non-empty, which is the condition LoadGeometry
            ' checks before generating vertices.
            If Me.RigidVerts.Count > 0 Then
                cloneData.RigidVerts.AddItem(Me.RigidVerts.Items.First)
            End If

            cloneData.SoftVerts = New TArray(Of FSoftVertex)
            If Me.SoftVerts.Count > 0 Then
                cloneData.SoftVerts.AddItem(Me.SoftVerts.Items.First)
            End If

            ' The Unk arrays are created empty only when the source has them, so the clone keeps
            ' the source's layout for WriteData.
            If Me.Unk1C IsNot Nothing Then
                cloneData.Unk1C = New TArray(Of FMesh3Unk4_MK)
            End If
            If Me.Unk28 IsNot Nothing Then
                cloneData.Unk28 = New TArray(Of FMesh3Unk4_MK)
            End If
            cloneData.Bones = New TArray(Of Int16ArrayItem)
            cloneData.NumTexCoords = Me.NumTexCoords

            Return cloneData
        End Function

        ''' <summary>
        ''' A bone's position in this sequence is the chunk-local index that vertex weights refer
        ''' to.
        ''' </summary>
        Public ReadOnly Property BoneIndices As IEnumerable(Of Int16ArrayItem) Implements ISkeletalMeshChunk.BoneIndices
            Get
                Return Bones.Items
            End Get
        End Property

        Public Property FirstVertex As Integer
        ''' <summary>
        ''' Returns one ChunkIndexedWeights per vertex of section index, including vertices without
        ''' weights, with bone indices expressed as positions in Bones. RigidVerts and SoftVerts
        ''' must be set before the call.
        ''' </summary>
        Public Function LoadGeometry(value As IExtendedGeometryData, index As Integer, boneMap As IBoneMap, profile As IPackageProfile) As IEnumerable(Of ChunkIndexedWeights)
            Dim results As New List(Of ChunkIndexedWeights)

            ' The section starts after all earlier sections. With SectionVertexCounts {100, 50,
            ' 30} and index 2, FirstVertex is 150.
            Me.FirstVertex = value.SectionVertexCounts.Take(index).Sum

            ' An index past the end gives a count of 0, so the last index becomes FirstVertex - 1
            ' and the range is empty.
            Dim sectionCountRounded As Integer = value.SectionVertexCounts.ElementAtOrDefault(index)
            Dim exclusiveLast = Me.FirstVertex + sectionCountRounded - 1
            ' Both bounds are inclusive despite the variable name; in the example above this
            ' selects keys 150 to 179.
            Dim items = value.VertexBoneWeights.Where(Function(x) x.Key >= Me.FirstVertex AndAlso x.Key <= exclusiveLast).ToArray

            Me.Bones = New TArray(Of Int16ArrayItem)
            If items.Any Then
                ' Each bone name used anywhere in the section appears once. After mapping to
                ' global indices, Bones is sorted by that index, not by first use.
                Dim uniqueBonesInSection = items.SelectMany(Function(x) (From y In x.Value Select y.BoneName)).Distinct.ToArray

                Dim boneSet As New List(Of Int16ArrayItem)
                For Each item In uniqueBonesInSection
                    boneSet.Add(New Int16ArrayItem(boneMap.BoneNameToIndex(item)))
                Next

                Me.Bones.ReplaceItems((From x In boneSet Order By x.Value).ToArray, profile)

                ' A vertex with exactly one influence is rigid and one with more is soft; an entry
                ' with an empty list counts as neither. With influence counts {1, 3, 2}, this
                ' gives 1 rigid, 2 soft and MaxInfluences 3.
                Me.NumRigidVerts = items.Where(Function(x) x.Value.Count = 1).Count
                Me.NumSoftVerts = items.Where(Function(x) x.Value.Count > 1).Count
                Me.MaxInfluences = Math.Max(items.Max(Function(x) x.Value.Count), 1)
            Else
                Me.NumRigidVerts = 0
                Me.NumSoftVerts = 0
                Me.MaxInfluences = 0
            End If

            ' Same inclusive end as the filter above.
            Dim lastIndex = Me.FirstVertex + value.SectionVertexCounts.ElementAtOrDefault(index) - 1

            Dim sectionBoneIndices As New Dictionary(Of String, Byte)

            ' Maps each bone name to its position in Bones. CByte throws OverflowException beyond
            ' 255, so a chunk can reference at most 256 bones. Indices missing from
            ' IndexToBoneName are skipped, but the positions of the remaining bones are unchanged.
            For i = 0 To Me.BoneIndices.Count - 1
                Dim boneIndex = Me.BoneIndices.ElementAtOrDefault(i).Value
                If boneMap.IndexToBoneName.ContainsKey(boneIndex) Then
                    Dim boneName = boneMap.IndexToBoneName(boneIndex)
                    sectionBoneIndices.Add(boneName, CByte(i))
                End If
            Next

            ' Every vertex in the range yields an entry, even without weights, so the results
            ' count equals the section's vertex count.
            For vertexIndex = Me.FirstVertex To lastIndex
                Dim sectionedWeightValue As New ChunkIndexedWeights(vertexIndex)
                If value.VertexBoneWeights.ContainsKey(vertexIndex) Then
                    Dim rawWeightInfo = value.VertexBoneWeights(vertexIndex)

                    ' The heaviest influence comes first. The lookup throws KeyNotFoundException
                    ' if a bone's name did not get a position above.
                    For Each bone In (From x In rawWeightInfo Order By x.BoneWeightByte Descending).ToArray
                        Dim boneIndex = sectionBoneIndices(bone.BoneName)
                        sectionedWeightValue.AddValue(boneIndex, bone.BoneWeightByte)
                    Next
                End If

                results.Add(sectionedWeightValue)
            Next

            Dim rigidVertList As New List(Of FRigidVertex)
            Dim softVertList As New List(Of FSoftVertex)
            ' Vertices are generated only when the chunk already held vertices of some kind.
            ' Otherwise both arrays end up empty, while the weights are still returned.
            If Me.RigidVerts.Count > 0 OrElse Me.SoftVerts.Count > 0 Then
                Dim tangentSpaceFactory = New UE3TangentSpaceFactory(value, -1.0F)

                For vert = 0 To results.Count - 1
                    Dim currentSectionedWeightValue = results(vert)

                    Dim vertIndex = currentSectionedWeightValue.VertexIndex

                    ' Indices and weights are taken over the same range, so they stay paired when
                    ' passed to SetBoneWeights.
                    Dim chunkBoneIndices = currentSectionedWeightValue.GetBoneChunkIndices(0, 3)
                    Dim weights = currentSectionedWeightValue.GetBoneWeights(0, 3)

                    ' IsSoft on the weight entry decides the vertex type. Both types share one
                    ' tangent space factory built from the same geometry.
                    If currentSectionedWeightValue.IsSoft Then
                        Dim softVert As New FSoftVertex(currentSectionedWeightValue.VertexIndex, value, tangentSpaceFactory, profile)
                        softVert.SetBoneWeights(chunkBoneIndices, weights)

                        softVertList.Add(softVert)
                    Else
                        Dim rigidVert As New FRigidVertex(currentSectionedWeightValue.VertexIndex, value, tangentSpaceFactory, profile)
                        rigidVert.SetBoneWeights(chunkBoneIndices, weights)

                        rigidVertList.Add(rigidVert)
                    End If
                Next
            End If

            ' The arrays are replaced, not appended to, so any previous vertices, such as a
            ' clone's samples, are discarded.
            Me.RigidVerts = New TArray(Of FRigidVertex)
            Me.SoftVerts = New TArray(Of FSoftVertex)
            Me.RigidVerts.ReplaceItems(rigidVertList, profile)
            Me.SoftVerts.ReplaceItems(softVertList, profile)

            Return results
        End Function

#Disable Warning IDE1006 ' Naming Styles
#Disable Warning IDE0130 ' Namespace does not match folder structure
        Public Property RigidVerts As TArray(Of FRigidVertex)
        Public Property SoftVerts As TArray(Of FSoftVertex)
        ''' <summary>
        ''' Both stay Nothing unless read under a profile with the Unk flag or created by Clone from
        ''' a source that had them.
        ''' </summary>
        Public Property Unk1C As TArray(Of FMesh3Unk4_MK)
        Public Property Unk28 As TArray(Of FMesh3Unk4_MK)
        Public Property Bones As TArray(Of Int16ArrayItem)
        ''' <summary>
        ''' The three counts are set by ReadData or LoadGeometry and written unchanged by WriteData.
        ''' </summary>
        Public Property NumRigidVerts As Integer
        Public Property NumSoftVerts As Integer
        Public Property MaxInfluences As Integer
        Public Property NumTexCoords As Integer
#Enable Warning IDE1006 ' Naming Styles
#Enable Warning IDE0130 ' Namespace does not match folder structure
    End Class
End Namespace
