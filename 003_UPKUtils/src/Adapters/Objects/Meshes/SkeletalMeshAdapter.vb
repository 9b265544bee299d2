' Reads, exposes, edits and writes back the binary payload of a skeletal mesh export that follows
' its property block. Each optional field is handled only when the package profile's SkeletalMesh
' flags call for it. ReadWithLoadMode, WriteData and GetCalculatedDataSize walk those flags in the
' same order, so a change to one must be made to all three. Getters call LoadData before touching
' fields and cache the adapters they build in fields that ClearData resets. Edits such as material
' reassignment recompute the payload size before and after and shift the LOD local offsets by the
' difference. Bytes left between the parsed fields and the export end are kept raw, so unparsed
' data is written back unchanged.
Imports System.IO
Imports UPK.Utils.Adapters.Objects.Properties
Imports UPK.Utils.BinaryExports
Imports UPK.Utils.Core
Imports UPK.Utils.Core.Meshes
Imports UPK.Utils.Core.Meshes.Skeletals
Imports UPK.Utils.IO
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.Meshes
Imports UPK.Utils.ObjectDescriptors
Imports UPK.Utils.PackageProfiles
Imports UPK.Utils.PackageProfiles.Meshes

Namespace Adapters.Objects.Meshes

    ''' <summary>
    ''' Adapter for one skeletal mesh export. Every field below is filled by ReadWithLoadMode, and
    ''' the _isDataLoaded flag inherited from the base class records whether that has happened.
    ''' </summary>
    Public Class SkeletalMeshAdapter
        Inherits MeshAdapterBase
        Implements ISkeletalMeshAdapter

#Region "Private fields"
        '(MagicSword)
        Private _unknownInt32BeforeProperties As Int32
        'UE2/3
        Private _unknownInt32BeforeBoneName As Int32
        ''' <summary>
        ''' Written only when the profile has a bone name. GetBoneName turns it into a name adapter
        ''' on demand.
        ''' </summary>
        Private _boneName As UNameIndex
        Private _offset As FVector
        ''' <summary>
        ''' Nullable so that HasRadius can tell a radius that was never read apart from a radius of
        ''' zero.
        ''' </summary>
        Private _radius As Single?
        Private _bounds As FBoxSphereBounds
        ''' <summary>
        ''' Object references to materials. LOD sections point into this array through their
        ''' MaterialIndex, so its order matters and must not change without updating those sections.
        ''' </summary>
        Private _materials As TArray(Of UObjectReference)
        '(G.G.Crew)
        Private _unknownObjRef As TArray(Of UObjectReference)

        ''' <summary>
        ''' Filled only when the profile has a mesh origin; otherwise it keeps its default value.
        ''' </summary>
        Private _meshOrigin As FVector
        Private _rotOrigin As FRotator

        ''' <summary>
        ''' Serialized as an opaque array and written back unchanged.
        ''' </summary>
        Private _edgeSkeleton As TArray(Of ByteArrayItem)

        ' Not in BL2/TPS
        Private _refSkeleton As TArray(Of FMeshBone)
        ' (MKKK)
        Private _mkSkel As FReferenceSkeleton_MK

        '(G.G.Crew)
        Private _skeletalDepth As Int32
        ' Not in BL2/TPS
        Private _lods As TArray(Of FStaticLODModel)
        ' Not in VC3
        Private _extraNameAfterLODs As UNameIndex
        ' Not in VC3
        Private _unknownNameArray As TArray(Of FNameWithInt32)

        '(My Little Pony)
        Private _materialBones As TArray(Of FMaterialBone)
        '(Superman 64)
        Private _sectionDepthBias As TArray(Of Int32ArrayItem)
        '(G.G.Crew)
        Private _conservativeBound As Single
        '(G.G.Crew)
        Private _boneBounds As TArray(Of FBoneBounds)

        ''' <summary>
        ''' Raw bytes from the end of the parsed fields up to the export end. Nothing means the
        ''' payload has not been loaded. An empty array means it was loaded and nothing was left
        ''' over.
        ''' </summary>
        Private _extraData As Byte()

        ''' <summary>
        ''' Cached result of GetBoneName, which may legitimately be Nothing.
        ''' </summary>
        Private _boneNameAdapter As INameAdapter
        ''' <summary>
        ''' Bone hierarchy cache built by GetIndexedBones. UpdateSkeleton sets it to Nothing so the
        ''' next call rebuilds it.
        ''' </summary>
        Private _bones As IEnumerable(Of IBone)

        ''' <summary>
        ''' A separate flag is needed because a Nothing bone name adapter is a valid cached answer
        ''' and cannot signal that the name was never resolved.
        ''' </summary>
        Private _isBoneNameResolved As Boolean

        ''' <summary>
        ''' The caches below stay Nothing until first requested, and ClearData sets them back to
        ''' Nothing.
        ''' </summary>
        Private _materialRefs As IEnumerable(Of IObjectReferenceAdapter)
        Private _skeletonBoneNames As IEnumerable(Of INameAdapter)
        Private _lodAdapters As IEnumerable(Of SkeletalMeshLODAdapter)

#End Region

#Region "Constructors"
        ''' <summary>
        ''' Only forwards to the base constructor; nothing is read until LoadData or an offset
        ''' update triggers ReadWithLoadMode.
        ''' </summary>
        Sub New(package As IPackageAdapter,
                adapterFactory As IAdapterFactory,
                objectDescriptor As IObjectDescriptor,
                value As IObjectExportAdapter)
            MyBase.New(package, adapterFactory, objectDescriptor, value)
        End Sub

#End Region

#Region "Public properties"
        ''' <summary>
        ''' Holds a default vector unless the profile has an offset, or Port created one.
        ''' </summary>
        Public ReadOnly Property Offset As FVector Implements ISkeletalMeshAdapter.Offset
            Get
                Return _offset
            End Get
        End Property

        Public ReadOnly Property MeshOrigin As FVector Implements ISkeletalMeshAdapter.MeshOrigin
            Get
                Return _meshOrigin
            End Get
        End Property

        Public ReadOnly Property MeshRotation As FRotator Implements ISkeletalMeshAdapter.MeshRotation
            Get
                Return _rotOrigin
            End Get
        End Property

        ''' <summary>
        ''' Before the payload is loaded this falls back to the base size. Once loaded it reports
        ''' the raw tail length, which is 0 when no bytes were left over.
        ''' </summary>
        Public Overrides ReadOnly Property ExtraDataSize As Long Implements ISkeletalMeshAdapter.ExtraDataSize
            Get
                If _extraData Is Nothing Then
                    Return MyBase.ExtraDataSize
                Else
                    Return _extraData.Length
                End If
            End Get
        End Property

        ''' <summary>
        ''' Reading the Value of an empty nullable throws, so callers should check HasRadius first.
        ''' </summary>
        Public Property Radius As Single Implements ISkeletalMeshAdapter.Radius
            Get
                Return _radius.Value
            End Get
            Set(value As Single)
                _radius = value
            End Set
        End Property

        Public ReadOnly Property HasRadius As Boolean Implements ISkeletalMeshAdapter.HasRadius
            Get
                Return _radius.HasValue
            End Get
        End Property

        Public ReadOnly Property Bounds As FBoxSphereBounds Implements ISkeletalMeshAdapter.Bounds
            Get
                Return _bounds
            End Get
        End Property
#End Region

#Region "Public methods"
        ''' <summary>
        ''' Adds the 4-byte leading integer when present, then the base size of header and
        ''' properties, then the payload. For example, 4 + 120 + 3000 = 3124. The payload term is 0
        ''' while the data is not loaded.
        ''' </summary>
        Public Overrides Function GetCalculatedLocalDataSize(profile As IPackageProfile) As Long
            Dim skelMeshProfile = profile.Mesh.SkeletalMesh
            Dim result As Long = 0

            If skelMeshProfile.HasUnknownInt32BeforeProperties Then
                result += 4
            End If

            result += MyBase.GetCalculatedLocalDataSize(profile)

            result += GetCalculatedDataSize(profile)

            Return result
        End Function

        ''' <summary>
        ''' Resolved once. When the profile has no bone name, _boneName stays Nothing and the cached
        ''' answer is Nothing.
        ''' </summary>
        Public Overrides Function GetBoneName() As INameAdapter Implements ISkeletalMeshAdapter.GetBoneName
            If Not _isBoneNameResolved Then
                LoadData()

                If _boneName IsNot Nothing Then
                    _boneNameAdapter = _adapterFactory.CreateNameAdapter(_boneName)
                End If

                _isBoneNameResolved = True
            End If

            Return _boneNameAdapter
        End Function

        ''' <summary>
        ''' No body setup reference is read for this mesh type, so callers always get Nothing.
        ''' </summary>
        Public Overrides Function GetBodySetupReference() As IObjectReferenceAdapter
            Return Nothing
        End Function

        ''' <summary>
        ''' When the profile has no material array, the empty result is cached without loading the
        ''' payload.
        ''' </summary>
        Public Overrides Function GetMaterialReferences() As IEnumerable(Of IObjectReferenceAdapter)
            If _materialRefs Is Nothing Then
                If _package.Profile.Mesh.SkeletalMesh.HasMaterials Then
                    LoadData()
                    _materialRefs = _materials.Items _
                    .Select(Function(x) _adapterFactory.CreateObjectReferenceAdapter((x))) _
                    .ToArray()
                Else
                    _materialRefs = {}
                End If

            End If
            Return _materialRefs
        End Function

        ''' <summary>
        ''' The empty default is cached first, so a profile with neither skeleton layout returns an
        ''' empty list and does not rebuild it on later calls.
        ''' </summary>
        Public Overrides Function GetSkeletonBoneNames() _
        As IEnumerable(Of INameAdapter)
            If _skeletonBoneNames Is Nothing Then
                _skeletonBoneNames = {}

                LoadData()

                If _package.Profile.Mesh.SkeletalMesh.HasRefSkeleton Then
                    _skeletonBoneNames = _refSkeleton.Items _
                                            .Select(Function(x) _adapterFactory.CreateNameAdapter(x.Name)) _
                                            .ToArray()
                ElseIf _package.Profile.Mesh.SkeletalMesh.HasReferenceSkeleton_MK Then
                    _skeletonBoneNames = _mkSkel.BoneNames.Items _
                                            .Select(Function(x) _adapterFactory.CreateNameAdapter(x)) _
                                            .ToArray()
                End If
            End If

            Return _skeletonBoneNames
        End Function

        ''' <summary>
        ''' Bones are built in two passes. The first creates every bone, so the second can link a
        ''' child to a parent that appears later in the list. A bone whose parent index equals its
        ''' own index is a root; for example, bone 0 with parent 0 gets no parent. If the profile
        ''' has neither skeleton layout, the result stays Nothing and is recomputed on the next
        ''' call.
        ''' </summary>
        Public Overrides Function GetIndexedBones() As IEnumerable(Of IBone)
            If _bones Is Nothing Then
                LoadData()

                If _package.Profile.Mesh.SkeletalMesh.HasRefSkeleton Then
                    Dim bones = New List(Of UE3Bone)

                    For Each item In _refSkeleton.Items
                        Dim name = _adapterFactory.CreateNameAdapter(item.Name)

                        bones.Add(New UE3Bone(name.ToString(), item.BonePos))
                    Next

                    For i = 0 To _refSkeleton.Count - 1
                        Dim ue2Bone = _refSkeleton.Items(i)
                        Dim ue3Bone = bones(i)

                        ' Example: bone 3 with ParentIndex 1 gets bones(1) as its parent.
                        If ue2Bone.ParentIndex <> i Then
                            Dim ue3Parent = bones(ue2Bone.ParentIndex)
                            ue3Bone.Parent = ue3Parent
                        End If
                    Next
                    _bones = bones
                ElseIf _package.Profile.Mesh.SkeletalMesh.HasReferenceSkeleton_MK Then
                    ' In this layout BoneNames, RefPose and Parentage are parallel arrays, all
                    ' indexed by the same bone position i.
                    Dim bones = New List(Of UE3Bone)

                    For i = 0 To _mkSkel.BoneNames.Count - 1
                        Dim nameIndex = _mkSkel.BoneNames.Items(i)
                        Dim name = _adapterFactory.CreateNameAdapter(nameIndex)
                        Dim pos = _mkSkel.RefPose.Items(i)

                        bones.Add(New UE3Bone(name.ToString(), pos))
                    Next

                    For i = 0 To _mkSkel.BoneNames.Count - 1
                        Dim ue3Bone = bones(i)
                        Dim parentIndex = _mkSkel.Parentage.Items(i).Value
                        If parentIndex <> i Then
                            Dim ue3Parent = bones(parentIndex)
                            ue3Bone.Parent = ue3Parent
                        End If
                    Next
                    _bones = bones
                End If
            End If

            Return _bones
        End Function

        ''' <summary>
        ''' Each LOD adapter gets its position in the array and this mesh, so later edits can find
        ''' their way back to this mesh by index.
        ''' </summary>
        Public Overrides Function GetLODs() As IEnumerable(Of IMeshLODAdapter)
            If _lodAdapters Is Nothing Then
                LoadData()

                If _lods Is Nothing Then
                    _lodAdapters = {}
                Else
                    Dim lodAdapters = New List(Of SkeletalMeshLODAdapter)

                    For i As Integer = 0 To _lods.Count - 1
                        lodAdapters.Add(New SkeletalMeshLODAdapter(_lods.Items(i), Me, i, _package, _adapterFactory))
                    Next

                    _lodAdapters = lodAdapters
                End If
            End If

            Return _lodAdapters
        End Function

        ''' <summary>
        ''' The base class shifts its own offsets first, then each loaded LOD shifts its own. LODs
        ''' that were never read have nothing to shift.
        ''' </summary>
        Public Overrides Sub ShiftLocalOffsets(increment As Long, profile As IPackageProfile)
            MyBase.ShiftLocalOffsets(increment, profile)

            If _lods IsNot Nothing Then
                For Each item In _lods.Items
                    item.ShiftLocalOffsets(increment, profile)
                Next
            End If
        End Sub

        ''' <summary>
        ''' The payload is read with loading forced on, so _lods is populated before its offsets are
        ''' rewritten. If it is already loaded, the read just seeks past it.
        ''' </summary>
        Public Overrides Sub UpdateAndSaveOffsets(increment As Long, minOffset? As Long)
            Using reader = _package.CreateReader(ExportObject.SerializedData.Offset)
                ReadWithLoadMode(reader, _package.Profile, True)
            End Using

            MyBase.UpdateAndSaveOffsets(increment, minOffset)

            For Each item In _lods.Items
                item.UpdateLocalDataOffsets(increment, minOffset, _package)
            Next
        End Sub

        ''' <summary>
        ''' Base records come first, followed by the records of every LOD flattened into one list.
        ''' </summary>
        Public Overrides Function GetLocalOffsetRecords(profile As IPackageProfile) As IEnumerable(Of ILocalOffsetRecord)
            Dim result = New List(Of ILocalOffsetRecord)

            result.AddRange(MyBase.GetLocalOffsetRecords(profile))
            result.AddRange(_lods.Items.SelectMany(Function(x) x.GetLocalOffsetRecords(profile)).ToArray())

            Return result
        End Function

        ''' <summary>
        ''' Names are gathered under the same profile flags that WriteData uses, so every name index
        ''' the payload will write is reported.
        ''' </summary>
        Public Overrides Function GetNameIndices(profile As IPackageProfile) As IEnumerable(Of UNameIndex)
            Dim result = New List(Of UNameIndex)

            With profile.Mesh.SkeletalMesh
                result.AddRange(MyBase.GetNameIndices(profile))
                If .HasBoneName Then
                    result.Add(_boneName)
                End If
                If .HasRefSkeleton Then
                    result.AddRange(_refSkeleton.GetNameIndices(profile))
                End If
                If .HasReferenceSkeleton_MK Then
                    result.AddRange(_mkSkel.GetNameIndices(profile))
                End If
                If .HasMaterialBones Then
                    result.AddRange(_materialBones.GetNameIndices(profile))
                End If
                If .HasExtraNameAfterLods Then
                    result.Add(_extraNameAfterLODs)
                End If
                If .HasNameArrayAfterLods Then
                    result.AddRange(_unknownNameArray.GetNameIndices(profile))
                End If
            End With

            Return result
        End Function

        ''' <summary>
        ''' The two reference arrays are reported only under the same flags that decide whether they
        ''' are written.
        ''' </summary>
        Public Overrides Function GetObjectReferences(profile As IPackageProfile) As IEnumerable(Of UObjectReference)
            Dim result = New List(Of UObjectReference)

            With profile.Mesh.SkeletalMesh
                result.AddRange(MyBase.GetObjectReferences(profile))
                If .HasMaterials Then
                    result.AddRange(_materials.Items)
                End If
                If .HasUnknownObjectReferenceArrayAfterMaterials Then
                    result.AddRange(_unknownObjRef.Items)
                End If
            End With

            Return result
        End Function

        ''' <summary>
        ''' Example: materials [A, B] with sections s0→0, s1→1 and s2→1. Swapping s0 to C overwrites
        ''' slot 0, because only s0 uses index 0. Swapping s1 to A points s1 at slot 0 and leaves B
        ''' in place for s2. Swapping s1 to a new D appends D at slot 2 and points s1 at it.
        ''' </summary>
        Public Overrides Sub UpdateMeshSectionMaterial(lodIndex As Integer,
                                                       sectionIndex As Integer,
                                                       originalMaterialIndex? As Integer,
                                                       originalRef As IObjectReferenceAdapter,
                                                       newRef As IObjectReferenceAdapter)
            ' The original material index is required; without it the call throws before anything
            ' is changed.
            If Not originalMaterialIndex.HasValue Then
                Throw New ArgumentNullException(NameOf(originalMaterialIndex))
            End If
            ' The section adapter keeps the index it was created with, which an earlier edit of the
            ' same section may have changed; the section itself holds the current one.
            originalMaterialIndex = _lods.Items(lodIndex).Sections.Items(sectionIndex).MaterialIndex

            ' The size before the edit is captured so the growth from an appended reference can be
            ' applied to the LOD offsets afterwards.
            Dim dataSizeBeforeUpdate As Long = GetCalculatedDataSize(_package.Profile)

            Dim allSections = _lods.Items _
                        .SelectMany(Function(x) x.Sections.Items) _
                        .ToArray()

            ' True only when the index lies inside the material array. With 3 materials, index 2
            ' gives 2 >= 2 (true) and index 3 gives false.
            Dim updateMaterialsMeta = (_materials.Count - 1 >= originalMaterialIndex.Value)

            ' If we're updating a material that only has one section, or updating the material that the current section uses, then we just need to overwrite the same material index
            If allSections.Count(Function(x) x.MaterialIndex = originalMaterialIndex.Value) = 1 AndAlso updateMaterialsMeta Then
                ' Only the stored object index is changed, so the array size stays the same and
                ' the increment below is 0.
                _materials.Items(originalMaterialIndex.Value).Update(newRef.Value.Index)
            Else
                ' Otherwise, we need to either add a new reference at the end or add the section to an existing material
                Dim targetSection = _lods.Items(lodIndex).Sections.Items(sectionIndex)
                ' Matches on the package object index, so a material already in the list is reused
                ' instead of being added a second time.
                Dim existingMaterialRef = _materials.Items.FirstOrDefault(Function(x) x.Index = newRef.Value.Index)

                If existingMaterialRef Is Nothing Then
                    ' Add material at the end
                    targetSection.MaterialIndex = _materials.Count
                    ' Example: with 3 materials the section is first set to index 3, and the array
                    ' then grows to 4 entries.
                    _materials.AddItem(newRef.Value)
                Else
                    ' Otherwise, set this section to use the existing material
                    targetSection.MaterialIndex = _materials.Items.IndexOf(existingMaterialRef)

                    ' And then need to check the previous material
                    If allSections.Count(Function(x) x.MaterialIndex = originalMaterialIndex.Value) = 0 Then
                        ' If there's no sections using the previous material, then we remove it and update the following sections' material index
                        If updateMaterialsMeta Then
                            _materials.RemoveItem(originalMaterialIndex.Value)

                            For Each sectionToUpdate In allSections _
                            .Where(Function(x) x.MaterialIndex > originalMaterialIndex.Value) _
                            .ToArray()
                                targetSection = sectionToUpdate
                                targetSection.MaterialIndex -= 1
                            Next
                        End If
                    End If
                End If

                ' As we have committed offset changes, clear the material references to ensure that the data is extracted on the next call
                _materialRefs = Nothing
            End If

            ' The difference in payload size after the edit is computed here. For example,
            ' appending one reference makes this the size of that single entry.
            Dim increment As Long = GetCalculatedDataSize(_package.Profile) - dataSizeBeforeUpdate

            If increment <> 0 Then
                ' LOD data is written after the material array, so the offsets stored in the LODs
                ' move by exactly the material array's growth.
                _lods.ShiftLocalOffsets(increment, _package.Profile)
            End If
        End Sub

        ''' <summary>
        ''' Clearing _isDataLoaded makes GetCalculatedDataSize return 0 and lets the next load
        ''' re-read the payload. Resetting the bone-name flag forces that name to be resolved again.
        ''' </summary>
        Public Overrides Sub ClearData()
            MyBase.ClearData()

            _materialRefs = Nothing
            _extraData = Nothing
            _isBoneNameResolved = False
            _skeletonBoneNames = Nothing
            _lodAdapters = Nothing
            _bones = Nothing

            _isDataLoaded = False
        End Sub
#End Region

#Region "Protected methods"
        ''' <summary>
        ''' Bones are matched to the imported data by name. Entries without a position, and entries
        ''' with no imported bone of the same name, keep their current pose. This step expects
        ''' GetLODs to have run already, because it clears geometry through the cached LOD adapters.
        ''' </summary>
        Protected Overrides Sub UpdateSkeleton(data As IExtendedGeometryData)
            If _package.Profile.Mesh.SkeletalMesh.HasRefSkeleton Then
                For Each item In _refSkeleton.Items
                    If item.BonePos Is Nothing Then
                        Continue For
                    End If

                    Dim name = _adapterFactory.CreateNameAdapter(item.Name)

                    ' Remember that the bone position in ref skeleton is a DINCREMENT!
                    ' You can verify that by looking at the mesh for BL2 object HellNobSkin_Real_Undead
                    Dim matchedBone = data.Bones.FirstOrDefault(Function(x) x.Name = name.ToString())

                    If matchedBone IsNot Nothing Then
                        ' Writes the imported translation and rotation into the stored pose in
                        ' place, so the next WriteData serializes them.
                        item.BonePos.Update(matchedBone.UE3Translation, matchedBone.UE3Rotation)
                    End If
                Next
            ElseIf _package.Profile.Mesh.SkeletalMesh.HasReferenceSkeleton_MK Then
                For i = 0 To _mkSkel.BoneNames.Count - 1
                    Dim pos = _mkSkel.RefPose.Items(i)

                    If pos Is Nothing Then
                        Continue For
                    End If

                    Dim nameIndex = _mkSkel.BoneNames.Items(i)
                    Dim name = _adapterFactory.CreateNameAdapter(nameIndex)

                    ' Remember that the bone position in ref skeleton is a DINCREMENT!
                    ' You can verify that by looking at the mesh for BL2 object HellNobSkin_Real_Undead
                    Dim matchedBone = data.Bones.FirstOrDefault(Function(x) x.Name = name.ToString())

                    If matchedBone IsNot Nothing Then
                        pos.Update(matchedBone.UE3Translation, matchedBone.UE3Rotation)
                    End If
                Next
            End If

            ' Reset mesh references so data is written out
            For Each item In _lodAdapters.ToList()
                item.ClearGeometryData()
            Next

            ' Reset bones, just in case, so the data is re-read from the SerializedData property
            _bones = Nothing
        End Sub

        ''' <summary>
        ''' Hands the raw tail to the base class so it survives a round trip.
        ''' </summary>
        Protected Overrides ReadOnly Property UnsupportedData As Byte()
            Get
                Return _extraData
            End Get
        End Property

        ''' <summary>
        ''' Sockets is kept when properties are replaced during import.
        ''' </summary>
        Protected Overrides ReadOnly Property PreserveDuringImportPropertyNames As IEnumerable(Of String)
            Get
                Return {"Sockets"}
            End Get
        End Property

        ''' <summary>
        ''' bHasVertexColors must always be imported, because ReadWithLoadMode passes it to every
        ''' LOD before reading it.
        ''' </summary>
        Protected Overrides ReadOnly Property MandatoryImportPropertyNames As IEnumerable(Of String)
            Get
                Return {"bHasVertexColors"}
            End Get
        End Property

        ''' <summary>
        ''' Counts the leading integer and the base size, and adds the payload only once it is
        ''' loaded. For example, 4 + 120 before loading becomes 4 + 120 + 3000 after.
        ''' </summary>
        Protected Overrides Function GetCalculatedReadSize(profile As IPackageProfile) As Long
            Dim skelMeshProfile = profile.Mesh.SkeletalMesh

            Dim result As Long = MyBase.GetCalculatedLocalDataSize(profile)

            If skelMeshProfile.HasUnknownInt32BeforeProperties Then
                result += 4
            End If

            If _isDataLoaded Then
                result += GetCalculatedDataSize(profile)
            End If

            Return result
        End Function

        ''' <summary>
        ''' A field the target profile expects but the source lacks gets a default value; for the
        ''' bone name, that is the None name, and the cached name is marked unresolved. Fields the
        ''' target lacks stay in memory but are not written, because WriteData checks the target
        ''' flags. A name after the LODs cannot be synthesized, so the port stops with an exception.
        ''' The result is whatever the LOD array's port reports.
        ''' </summary>
        Public Overrides Function Port(originalProfile As IPackageProfile,
                                       targetProfile As IPackageProfile) As IEnumerable(Of String)
            Dim originalSmProfile = originalProfile.Mesh.SkeletalMesh
            Dim smProfile = targetProfile.Mesh.SkeletalMesh

            If originalSmProfile.HasBoneName <> smProfile.HasBoneName Then
                If smProfile.HasBoneName Then
                    _boneName = _package.Names.GetUNameIndex(UConstants.None)
                    _isBoneNameResolved = False
                End If
            End If

            If originalSmProfile.HasOffset <> smProfile.HasOffset Then
                If smProfile.HasOffset Then
                    _offset = New FVector()
                End If
            End If

            If originalSmProfile.HasBounds <> smProfile.HasBounds Then
                If smProfile.HasBounds Then
                    _bounds = New FBoxSphereBounds
                End If
            End If

            If originalSmProfile.HasBoneBounds <> smProfile.HasBoneBounds Then
                If smProfile.HasBoneBounds Then
                    _boneBounds = New TArray(Of FBoneBounds)()
                End If
            End If

            If originalSmProfile.HasEdgeSkeleton <> smProfile.HasEdgeSkeleton Then
                If smProfile.HasEdgeSkeleton Then
                    _edgeSkeleton = New TArray(Of ByteArrayItem)()
                End If
            End If

            If originalSmProfile.HasSectionDepthBias <> smProfile.HasSectionDepthBias Then
                If smProfile.HasSectionDepthBias Then
                    _sectionDepthBias = New TArray(Of Int32ArrayItem)()
                End If
            End If

            If originalSmProfile.HasExtraNameAfterLods <> smProfile.HasExtraNameAfterLods Then
                If smProfile.HasExtraNameAfterLods Then
                    ThrowPortUnsupportedException(originalProfile, targetProfile, NameOf(smProfile.HasExtraNameAfterLods))
                End If
            End If

            Return _lods.Port(originalProfile, targetProfile)
        End Function

        ''' <summary>
        ''' The read order must match WriteData and GetCalculatedDataSize field for field. Imported
        ''' meshes are not re-read from the package.
        ''' </summary>
        Protected Overrides Sub ReadWithLoadMode(reader As IUBinaryReader, profile As IPackageProfile, loadData As Boolean)
            If _isImported Then
                Return
            End If

            If profile.Mesh.SkeletalMesh.HasUnknownInt32BeforeProperties Then
                _unknownInt32BeforeProperties = reader.ReadInt32()
            End If

            ' Header and properties are always read, even when the payload will not be.
            MyBase.ReadData(reader, profile)

            If _isDataLoaded Then
                ' Skipping by the computed size leaves the reader at the payload end. For example,
                ' a 3000-byte payload read from position 200 ends at 3200.
                reader.Seek(GetCalculatedDataSize(profile), SeekOrigin.Current)
                Return
            End If

            ' With loading off, only properties are read and the flag stays false, so the size
            ' methods leave the payload out.
            If Not loadData Then
                Return
            End If

            Dim skelMeshProfile = profile.Mesh.SkeletalMesh
            ' Unsupported profiles are rejected here, before any payload byte is consumed.
            If Not skelMeshProfile.IsSupported Then
                Throw New NotSupportedException(skelMeshProfile.UnsupportedProfileMessage)
            End If

            If skelMeshProfile.HasUnknowIntBeforeBoneName Then
                _unknownInt32BeforeBoneName = reader.ReadInt32()
            End If

            If skelMeshProfile.HasBoneName Then
                _boneName = New UNameIndex
                _boneName.Read(reader, profile)
            End If

            If skelMeshProfile.HasOffset Then
                _offset = New FVector
                _offset.Read(reader, profile)
            End If

            If skelMeshProfile.HasRadius Then
                _radius = reader.ReadSingle()
            End If

            If skelMeshProfile.HasBounds Then
                _bounds = New FBoxSphereBounds
                _bounds.Read(reader, profile)
            End If

            If skelMeshProfile.HasConservativeBounds Then
                _conservativeBound = reader.ReadSingle()
            End If

            If skelMeshProfile.HasBoneBounds Then
                _boneBounds = New TArray(Of FBoneBounds)
                _boneBounds.Read(reader, profile)
            End If

            If skelMeshProfile.HasMaterials Then
                _materials = New TArray(Of UObjectReference)
                _materials.Read(reader, profile)
            End If

            If skelMeshProfile.HasSectionDepthBias Then
                _sectionDepthBias = New TArray(Of Int32ArrayItem)
                _sectionDepthBias.Read(reader, profile)
            End If

            If skelMeshProfile.HasUnknownObjectReferenceArrayAfterMaterials Then
                _unknownObjRef = New TArray(Of UObjectReference)
                _unknownObjRef.Read(reader, profile)
            End If

            If skelMeshProfile.HasMeshOrigin Then
                _meshOrigin = New FVector
                _meshOrigin.Read(reader, profile)
            End If
            If skelMeshProfile.HasRotOrigin Then
                _rotOrigin = New FRotator
                _rotOrigin.Read(reader, profile)
            End If

            If skelMeshProfile.HasEdgeSkeleton Then
                _edgeSkeleton = New TArray(Of ByteArrayItem)
                _edgeSkeleton.Read(reader, profile)
            End If

            If skelMeshProfile.HasRefSkeleton Then
                _refSkeleton = New TArray(Of FMeshBone)
                _refSkeleton.Read(reader, profile)

                ' Each bone's Index is needed by PrintSkeleton to spot roots, whose ParentIndex
                ' equals their own Index.
                For i As Integer = 0 To _refSkeleton.Count - 1
                    ' This is  not read from the package, so we manually assign it
                    _refSkeleton.Items(i).Index = i
                Next
            End If

            If skelMeshProfile.HasReferenceSkeleton_MK Then
                _mkSkel = New FReferenceSkeleton_MK()
                _mkSkel.Read(reader, profile)
            End If

            If skelMeshProfile.HasSkeletalDepth Then
                _skeletalDepth = reader.ReadInt32()
            End If

            If skelMeshProfile.HasMaterialBones Then
                _materialBones = New TArray(Of FMaterialBone)
                _materialBones.Read(reader, profile)
            End If

            ' The flag may be stored as a byte-sized or an int32-sized bool property. When neither
            ' is present it stays False.
            Dim bHasVertexColors As Boolean = False
            Dim bHasVertexColorsPropBoolByte = GetProperty(Of FObjectBoolAsBytePropertyAdapter)("bHasVertexColors")
            If bHasVertexColorsPropBoolByte Is Nothing Then
                Dim bHasVertexColorsPropBoolInt32 = GetProperty(Of FObjectBoolAsInt32PropertyAdapter)("bHasVertexColors")
                If bHasVertexColorsPropBoolInt32 IsNot Nothing Then
                    bHasVertexColors = bHasVertexColorsPropBoolInt32.BoolValue
                End If
            Else
                bHasVertexColors = bHasVertexColorsPropBoolByte.BoolValue
            End If

            _lods = New TArray(Of FStaticLODModel)
            ' The vertex colour flag is set on each LOD before it reads, so every LOD's read can
            ' depend on it.
            _lods.Read(reader, profile, Sub(item, r, p)
                                            item.bHasVertexColorsProp = bHasVertexColors
                                            item.Read(r, p)
                                        End Sub)

            If skelMeshProfile.HasExtraNameAfterLods Then
                _extraNameAfterLODs = New UNameIndex()
                _extraNameAfterLODs.Read(reader, profile)
            End If

            If skelMeshProfile.HasNameArrayAfterLods Then
                _unknownNameArray = New TArray(Of FNameWithInt32)()
                _unknownNameArray.Read(reader, profile)
            End If

            ' It seems some files don't have unsupported data, like the first mesh for Superman 64 (ClarkKent_HELMET_LOD0)
            Dim extraDataRange = DataRange.FromOffsets(reader.Position, _endOffset)
            If extraDataRange.Size > 0 Then
                _extraData = reader.ReadBytes(extraDataRange.Size)
            Else
                _extraData = {}
            End If

            ' Set last, so a read that throws partway never marks the payload as loaded.
            _isDataLoaded = True
        End Sub

        ''' <summary>
        ''' Roots are the bones that are their own parent. The bones are sorted by name first, and
        ''' each root then prints its subtree from that sorted list.
        ''' </summary>
        Private Sub PrintSkeleton()
            Dim childBones = _refSkeleton.Items _
                            .OrderBy(Function(x) _adapterFactory.CreateNameAdapter(x.Name).ToString) _
                            .ToList()
            Dim rootBones = childBones.Where(Function(x) x.ParentIndex = x.Index).ToArray()

            For Each item In rootBones
                ' Gets the bones in the bone hierarchy
                item.RecursivePrint(childBones, "", _adapterFactory)
            Next
        End Sub

        ''' <summary>
        ''' Writes the fields in the same order ReadWithLoadMode reads them, using the target
        ''' profile's flags. The LODs are always written, and the raw tail is written whenever it
        ''' exists.
        ''' </summary>
        Protected Overrides Sub WriteData(writer As IUBinaryWriter, profile As IPackageProfile)
            If Not profile.Mesh.SkeletalMesh.IsSupported Then
                Throw New NotSupportedException(profile.Mesh.SkeletalMesh.UnsupportedProfileMessage)
            End If

            If profile.Mesh.SkeletalMesh.HasUnknownInt32BeforeProperties Then
                writer.WriteInt32(_unknownInt32BeforeProperties)
            End If

            WriteProperties(writer, profile)

            If profile.Mesh.SkeletalMesh.HasUnknowIntBeforeBoneName Then
                writer.WriteInt32(_unknownInt32BeforeBoneName)
            End If

            If profile.Mesh.SkeletalMesh.HasBoneName Then
                _boneName.Write(writer, profile)
            End If

            If profile.Mesh.SkeletalMesh.HasOffset Then
                _offset.Write(writer, profile)
            End If

            If profile.Mesh.SkeletalMesh.HasRadius Then
                ' Needs a radius to exist; one read from a profile with this flag always does.
                writer.WriteSingle(_radius.Value)
            End If

            If profile.Mesh.SkeletalMesh.HasBounds Then
                _bounds.Write(writer, profile)
            End If

            If profile.Mesh.SkeletalMesh.HasConservativeBounds Then
                writer.WriteSingle(_conservativeBound)
            End If
            If profile.Mesh.SkeletalMesh.HasBoneBounds Then
                _boneBounds.Write(writer, profile)
            End If

            If profile.Mesh.SkeletalMesh.HasMaterials Then
                _materials.Write(writer, profile)
            End If

            If profile.Mesh.SkeletalMesh.HasSectionDepthBias Then
                _sectionDepthBias.Write(writer, profile)
            End If

            If profile.Mesh.SkeletalMesh.HasUnknownObjectReferenceArrayAfterMaterials Then
                _unknownObjRef.Write(writer, profile)
            End If

            If profile.Mesh.SkeletalMesh.HasMeshOrigin Then
                _meshOrigin.Write(writer, profile)
            End If
            If profile.Mesh.SkeletalMesh.HasRotOrigin Then
                _rotOrigin.Write(writer, profile)
            End If

            If profile.Mesh.SkeletalMesh.HasEdgeSkeleton Then
                _edgeSkeleton.Write(writer, profile)
            End If

            If profile.Mesh.SkeletalMesh.HasRefSkeleton Then
                _refSkeleton.Write(writer, profile)
            End If

            If profile.Mesh.SkeletalMesh.HasReferenceSkeleton_MK Then
                _mkSkel.Write(writer, profile)
            End If

            If profile.Mesh.SkeletalMesh.HasSkeletalDepth Then
                writer.WriteInt32(_skeletalDepth)
            End If

            If profile.Mesh.SkeletalMesh.HasMaterialBones Then
                _materialBones.Write(writer, profile)
            End If

            ' LODs have no profile flag, so they are written for every profile.
            _lods.Write(writer, profile)

            If profile.Mesh.SkeletalMesh.HasExtraNameAfterLods Then
                _extraNameAfterLODs.Write(writer, profile)
            End If

            If profile.Mesh.SkeletalMesh.HasNameArrayAfterLods Then
                _unknownNameArray.Write(writer, profile)
            End If

            ' Nothing here means the payload was never loaded, so nothing is appended.
            If _extraData IsNot Nothing Then
                writer.WriteBytes(_extraData)
            End If
        End Sub
#End Region

#Region "Private methods"
        ' Needs to be kept in sync with Read and ClearData
        Private Function GetCalculatedDataSize(profile As IPackageProfile) As Long
            ' The size mirrors the read order. Fixed fields count 4 bytes each; for example, the
            ' int before the bone name, the radius and the skeletal depth add 12. Arrays and
            ' structs report their own sizes.
            Dim skelMeshProfile = profile.Mesh.SkeletalMesh
            Dim result As Long = 0

            ' An unloaded payload counts as 0. This lets callers add the result unconditionally,
            ' and it is why ClearData resets the loaded flag.
            If Not _isDataLoaded Then
                Return 0
            End If

            If skelMeshProfile.HasUnknowIntBeforeBoneName Then
                result += 4
            End If

            If skelMeshProfile.HasBoneName Then
                result += _boneName.GetCalculatedLocalDataSize(profile)
            End If

            If skelMeshProfile.HasOffset Then
                result += _offset.GetCalculatedLocalDataSize(profile)
            End If

            If skelMeshProfile.HasRadius Then
                result += 4
            End If

            If skelMeshProfile.HasBounds Then
                result += _bounds.GetCalculatedLocalDataSize(profile)
            End If

            If skelMeshProfile.HasConservativeBounds Then
                result += 4
            End If
            If skelMeshProfile.HasBoneBounds Then
                result += _boneBounds.GetCalculatedLocalDataSize(profile)
            End If

            If skelMeshProfile.HasMaterials Then
                result += _materials.GetCalculatedLocalDataSize(profile)
            End If

            If skelMeshProfile.HasSectionDepthBias Then
                result += _sectionDepthBias.GetCalculatedLocalDataSize(profile)
            End If

            If skelMeshProfile.HasUnknownObjectReferenceArrayAfterMaterials Then
                result += _unknownObjRef.GetCalculatedLocalDataSize(profile)
            End If

            If skelMeshProfile.HasMeshOrigin Then
                result += _meshOrigin.GetCalculatedLocalDataSize(profile)
            End If
            If skelMeshProfile.HasRotOrigin Then
                result += _rotOrigin.GetCalculatedLocalDataSize(profile)
            End If

            If skelMeshProfile.HasEdgeSkeleton Then
                result += _edgeSkeleton.GetCalculatedLocalDataSize(profile)
            End If

            If skelMeshProfile.HasRefSkeleton Then
                result += _refSkeleton.GetCalculatedLocalDataSize(profile)
            End If

            If skelMeshProfile.HasReferenceSkeleton_MK Then
                result += _mkSkel.GetCalculatedLocalDataSize(profile)
            End If

            If skelMeshProfile.HasSkeletalDepth Then
                result += 4
            End If

            If skelMeshProfile.HasMaterialBones Then
                result += _materialBones.GetCalculatedLocalDataSize(profile)
            End If

            ' The LOD array is counted for every profile, matching how it is always read and
            ' written.
            result += _lods.GetCalculatedLocalDataSize(profile)

            If skelMeshProfile.HasExtraNameAfterLods Then
                result += _extraNameAfterLODs.GetCalculatedLocalDataSize(profile)
            End If

            If skelMeshProfile.HasNameArrayAfterLods Then
                result += _unknownNameArray.GetCalculatedLocalDataSize(profile)
            End If

            ' The raw tail is counted whenever it exists, and is 0 bytes when empty, just as
            ' WriteData writes it.
            If _extraData IsNot Nothing Then
                result += _extraData.Length
            End If

            Return result
        End Function

#End Region


    End Class

End Namespace
