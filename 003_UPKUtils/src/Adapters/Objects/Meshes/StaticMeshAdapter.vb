' Reads, writes and sizes the binary body of a static mesh export, and exposes its LODs, material
' references and body setup as adapters. ReadWithLoadMode parses the fields in a fixed order
' chosen by the package profile's StaticMesh flags. WriteData and GetCalculatedDataSize walk the
' same branches in the same order, so a field added or moved in one must be mirrored in the other
' two, or written sizes and offsets drift. Adapter caches are filled lazily through LoadData and
' reset by ClearData. Offset updates go to the base first, then the extra LOD if present, then
' each LOD.
Imports System.IO
Imports UPK.Utils.BinaryExports
Imports UPK.Utils.Core
Imports UPK.Utils.Core.Meshes
Imports UPK.Utils.Core.Meshes.Statics
Imports UPK.Utils.Meshes
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.IO
Imports UPK.Utils.PackageProfiles

Namespace Adapters.Objects.Meshes

    Public Class StaticMeshAdapter
        Inherits MeshAdapterBase
        Implements IStaticMeshAdapter

        Private _bounds As FBoxSphereBounds
        Private _bodySetup As UObjectReference
        Private _extraBodySetup As UObjectReference
        ''' <summary>
        ''' Only one of the node fields below (_legacyNodes, _mkNodes, _bioshockNodes, or
        ''' _nodeBounds with _nodes) is populated, chosen by the profile's node flags; the others
        ''' stay Nothing.
        ''' </summary>
        Private _legacyNodes As TBulkArray(Of FkDOPNodeLegacy)
        Private _nodeBounds As FkDOPBounds
        Private _nodes As TBulkArray(Of FkDOPNode)
        Private _mkNodes As TArray(Of FkDOPNode_MK)
        Private _bioshockNodes As FkDOPNode_Bioshock
        Private _triangles As TBulkArray(Of FkDOPTriangle)
        ''' <summary>
        ''' Stored only when the profile has an internal version; a value above 16 also gates
        ''' _nameArray in reading, writing, sizing and GetNameIndices.
        ''' </summary>
        Private _internalVersion As Int32
        Private _nameArray As TArray(Of UNameIndex)
        Private _lods As TArray(Of FStaticMeshLODModel)
        ''' <summary>
        ''' Read as an Int32 but tested as a Boolean, so any nonzero value means _extraLod was read
        ''' and must be written and sized.
        ''' </summary>
        Private _extraLodFlag As Int32
        Private _extraLod As FStaticMeshLODModel
        Private _extraLodf74 As Int32
        Private _extraLodIntArray As TArray(Of Int32ArrayItem)
        Private _extraLodFStaticMeshUnk5Array As TArray(Of FStaticMeshUnk5)
        ''' <summary>
        ''' Nothing until the body is parsed; afterwards it holds the bytes between the end of the
        ''' LOD array and _endOffset, possibly an empty array.
        ''' </summary>
        Private _extraData As Byte()

        Private _unknownIntBeforeLods As Int32

        ''' <summary>
        ''' Lazy adapter caches built from the parsed fields and cleared by ClearData.
        ''' </summary>
        Private _bodySetupRef As IObjectReferenceAdapter
        ''' <summary>
        ''' Needed separately because a resolved body setup reference can legitimately be Nothing.
        ''' </summary>
        Private _isBodySetupResolved As Boolean
        Private _materialRefs As IEnumerable(Of IObjectReferenceAdapter)
        Private _positions As IEnumerable(Of FVector)
        Private _triangleIndices As IEnumerable(Of Int32)
        Private _lodAdapters As IEnumerable(Of IStaticMeshLODAdapter)

        Public Sub New(package As IPackageAdapter, adapterFactory As IAdapterFactory, objectDescriptor As UPK.Utils.ObjectDescriptors.IObjectDescriptor, value As IObjectExportAdapter)
            MyBase.New(package, adapterFactory, objectDescriptor, value)
        End Sub

        Public ReadOnly Property Bounds As FBoxSphereBounds Implements IStaticMeshAdapter.Bounds
            Get
                Return _bounds
            End Get
        End Property

        ''' <summary>
        ''' Before the body is parsed this falls back to the base size; afterwards it is the count
        ''' of trailing bytes kept verbatim.
        ''' </summary>
        Public Overrides ReadOnly Property ExtraDataSize As Int64
            Get
                If _extraData Is Nothing Then
                    Return MyBase.ExtraDataSize
                Else
                    Return _extraData.Length
                End If
            End Get
        End Property

        Public Overrides Function GetBoneName() As INameAdapter
            Return Nothing
        End Function

        Public Overrides Function GetIndexedBones() As IEnumerable(Of IBone)
            Return {}
        End Function

        Public Overrides Function GetBodySetupReference() As IObjectReferenceAdapter
            ' The flag keeps a missing body setup from triggering LoadData on every call.
            If Not _isBodySetupResolved Then
                LoadData()
                If _bodySetup IsNot Nothing Then _bodySetupRef = _adapterFactory.CreateObjectReferenceAdapter(_bodySetup)
                _isBodySetupResolved = True
            End If
            Return _bodySetupRef
        End Function

        Public Overrides Function GetMaterialReferences() As IEnumerable(Of IObjectReferenceAdapter)
            If _materialRefs Is Nothing Then
                LoadData()
                ' Flattens the section materials of all LODs in LOD order, e.g. two LODs with 3
                ' and 2 sections give 5 references, section order kept within each LOD.
                Dim references = _lods.Items _
                    .SelectMany(Function(x) x.Sections.Items.Select(Function(s) s.Material)) _
                    .ToArray()
                _materialRefs = references.Select(Function(x) _adapterFactory.CreateObjectReferenceAdapter(x)).ToArray()
            End If
            Return _materialRefs
        End Function

        Public Overrides Function GetSkeletonBoneNames() As IEnumerable(Of INameAdapter)
            Return {}
        End Function

        Public Overrides Sub UpdateMeshSectionMaterial(lodIndex As Int32, sectionIndex As Int32, materialIndex As Int32?, originalRef As IObjectReferenceAdapter, newRef As IObjectReferenceAdapter)
            ' Retargets the existing reference in place to newRef's index; a Nothing originalRef
            ' leaves the mesh unchanged.
            If originalRef IsNot Nothing Then originalRef.Update(newRef.Value.Index)
        End Sub

        Public Overrides Function GetLODs() As IEnumerable(Of IMeshLODAdapter)
            If _lodAdapters Is Nothing Then
                LoadData()
                If _lods Is Nothing Then
                    _lodAdapters = {}
                Else
                    Dim lodAdapters = New List(Of StaticMeshLODAdapter)
                    For index As Int32 = 0 To _lods.Count - 1
                        ' Every LOD adapter receives its own index and the same cached material
                        ' reference list.
                        Dim lodAdapter = New StaticMeshLODAdapter(_lods.Items(index), Me, index, _package, _adapterFactory, GetMaterialReferences)
                        lodAdapters.Add(lodAdapter)
                    Next
                    _lodAdapters = lodAdapters
                End If
            End If
            Return _lodAdapters
        End Function

        Public Overrides Sub UpdateAndSaveOffsets(increment As Int64, minOffset As Int64?)
            ' Re-reads the export with loadData True so that the LOD and extra LOD fields exist
            ' before their offsets are adjusted.
            Using reader = _package.CreateReader(ExportObject.SerializedData.Offset)
                ReadWithLoadMode(reader, _package.Profile, True)
            End Using
            MyBase.UpdateAndSaveOffsets(increment, minOffset)
            ' AndAlso short-circuits, so _extraLodFlag is only consulted when the profile
            ' serializes an extra LOD.
            If _package.Profile.Mesh.StaticMesh.HasExtraLod AndAlso _extraLodFlag Then
                _extraLod.UpdateLocalDataOffsets(increment, minOffset, _package)
            End If
            For Each element In _lods.Items
                element.UpdateLocalDataOffsets(increment, minOffset, _package)
            Next
        End Sub

        Public Overrides Sub ShiftLocalOffsets(increment As Int64, profile As IPackageProfile)
            ' Same order as the other offset methods: base, optional extra LOD, then each LOD.
            MyBase.ShiftLocalOffsets(increment, profile)
            If profile.Mesh.StaticMesh.HasExtraLod AndAlso _extraLodFlag Then
                _extraLod.ShiftLocalOffsets(increment, profile)
            End If
            For Each element In _lods.Items
                element.ShiftLocalOffsets(increment, profile)
            Next
        End Sub

        Public Overrides Function GetLocalOffsetRecords(profile As IPackageProfile) As IEnumerable(Of ILocalOffsetRecord)
            Dim data = New List(Of ILocalOffsetRecord)
            data.AddRange(MyBase.GetLocalOffsetRecords(profile))
            If profile.Mesh.StaticMesh.HasExtraLod AndAlso _extraLodFlag Then
                data.AddRange(_extraLod.GetLocalOffsetRecords(profile))
            End If
            data.AddRange(_lods.Items.SelectMany(Function(x) x.GetLocalOffsetRecords(profile)).ToArray)
            Return data
        End Function

        Public Overrides Function GetNameIndices(profile As IPackageProfile) As IEnumerable(Of UNameIndex)
            Dim data = New List(Of UNameIndex)
            data.AddRange(MyBase.GetNameIndices(profile))
            ' Same condition as the read, so the name array is reported only when it was actually
            ' parsed.
            If (_internalVersion > 16) AndAlso profile.Mesh.StaticMesh.HasNameArrayIfInternalVersionAbove16 Then
                data.AddRange(_nameArray.Items)
            End If
            Return data
        End Function

        Public Overrides Function GetObjectReferences(profile As IPackageProfile) As IEnumerable(Of UObjectReference)
            Dim data = New List(Of UObjectReference)
            data.AddRange(MyBase.GetObjectReferences(profile))
            ' Adds the body setup references under the same profile flags that read them, so
            ' references can be remapped and written back consistently.
            If profile.Mesh.StaticMesh.HasBoundsAndBodySetup Then data.Add(_bodySetup)
            If profile.Mesh.StaticMesh.HasExtraBodySetup Then data.Add(_extraBodySetup)
            If profile.Mesh.StaticMesh.HasExtraLod AndAlso _extraLodFlag Then
                data.AddRange(_extraLod.GetObjectReferences(profile))
            End If
            data.AddRange(_lods.Items.SelectMany(Function(x) x.GetObjectReferences(profile)).ToArray)
            Return data
        End Function

        Public Overrides Sub UpdateMeshSectionIsShadowEnabled(lodIndex As Int32, sectionIndex As Int32, isShadowEnabled As Boolean)
            ' Profiles that store a shadow flag per section get it set as 1 or 0; otherwise the
            ' base class handles it.
            If _package.Profile.Mesh.FStaticMeshSection.HasEnableShadowCasting Then
                _lods.Items(lodIndex).Sections.Items(sectionIndex).EnableShadowCasting = If(isShadowEnabled = True, 1, 0)
            Else
                MyBase.UpdateMeshSectionIsShadowEnabled(lodIndex, sectionIndex, isShadowEnabled)
            End If
        End Sub

        Public Overrides Sub ClearData()
            MyBase.ClearData()
            _materialRefs = Nothing
            _isBodySetupResolved = False
            _extraData = Nothing
            _bodySetupRef = Nothing
            ' Dropping the caches and the loaded flag makes the next access re-parse the body and
            ' rebuild every adapter.
            _lodAdapters = Nothing
            _isDataLoaded = False
        End Sub

        Public Overrides Function GetCalculatedLocalDataSize(profile As IPackageProfile) As Int64
            ' Total local size is the base part plus the body computed from the parsed fields.
            Return MyBase.GetCalculatedLocalDataSize(profile) + GetCalculatedDataSize(profile)
        End Function

        Protected Overrides Sub UpdateSkeleton(data As IExtendedGeometryData)

        End Sub
        Protected Overrides ReadOnly Property UnsupportedData As Byte()
            Get
                Return _extraData
            End Get
        End Property
        Protected Overrides Function GetCalculatedReadSize(profile As IPackageProfile) As Int64
            Dim dataSize = MyBase.GetCalculatedLocalDataSize(profile)
            ' The body counts only once it is loaded, since an unloaded body is never parsed and
            ' GetCalculatedDataSize returns 0 then.
            If _isDataLoaded Then
                dataSize += GetCalculatedDataSize(profile)
            End If
            Return dataSize
        End Function
        Protected Overrides Sub ReadWithLoadMode(reader As IUBinaryReader, profile As IPackageProfile, loadData As Boolean)
            ' Imported objects carry no serialized body, so nothing is read.
            If _isImported Then
                Return
            End If
            ' The base data is always read first, leaving the reader at the start of the static
            ' mesh body.
            MyBase.ReadData(reader, profile)
            ' Three cases: not loaded and not asked to load stops after the base data; already
            ' loaded skips the body by its calculated size; otherwise the body is parsed below.
            If Not _isDataLoaded Then
                If Not loadData Then
                    Return
                End If
            Else
                ' Seeking by the calculated size leaves the reader just past the body, e.g. a body
                ' sized at 1200 bytes advances the position by 1200.
                reader.Seek(GetCalculatedDataSize(profile), SeekOrigin.Current)
                Return
            End If
            ' An unsupported profile throws before any body field is read, so no partial state is
            ' stored.
            If Not profile.Mesh.StaticMesh.IsSupported Then Throw New NotSupportedException(profile.Mesh.StaticMesh.UnsupportedProfileMessage)
            If profile.Mesh.StaticMesh.HasBoundsAndBodySetup Then
                _bounds = New FBoxSphereBounds()
                _bounds.Read(reader, profile)
                _bodySetup = New UObjectReference()
                _bodySetup.Read(reader, profile)
            End If
            If profile.Mesh.StaticMesh.HasExtraBodySetup Then
                _extraBodySetup = New UObjectReference()
                _extraBodySetup.Read(reader, profile)
            End If
            ' The branches are exclusive and checked in this order; a profile with none of the
            ' three flags uses the bounds plus nodes layout.
            If profile.Mesh.StaticMesh.HasLegacyKDOPNodes Then
                _legacyNodes = New TBulkArray(Of FkDOPNodeLegacy)()
                _legacyNodes.Read(reader, profile)
            ElseIf profile.Mesh.StaticMesh.HaskDOPNodesMK Then
                _mkNodes = New TArray(Of FkDOPNode_MK)()
                _mkNodes.Read(reader, profile)
            ElseIf profile.Mesh.StaticMesh.HaskDOPNodesBioshock Then
                _bioshockNodes = New FkDOPNode_Bioshock()
                _bioshockNodes.Read(reader, profile)
            Else
                _nodeBounds = New FkDOPBounds()
                _nodeBounds.Read(reader, profile)
                _nodes = New TBulkArray(Of FkDOPNode)()
                _nodes.Read(reader, profile)
            End If
            If profile.Mesh.StaticMesh.HasKDOPTriangles Then
                _triangles = New TBulkArray(Of FkDOPTriangle)()
                _triangles.Read(reader, profile)
            End If
            If profile.Mesh.StaticMesh.HasInternalVersion Then
                _internalVersion = reader.ReadInt32(IODataType.Any)
                If (_internalVersion > 16) AndAlso profile.Mesh.StaticMesh.HasNameArrayIfInternalVersionAbove16 Then
                    _nameArray = New TArray(Of UNameIndex)()
                    _nameArray.Read(reader, profile)
                End If
            End If
            If profile.Mesh.StaticMesh.HasExtraLod Then
                ' A nonzero flag means a full extra LOD model follows.
                _extraLodFlag = reader.ReadInt32(IODataType.Any)
                If _extraLodFlag Then
                    _extraLod = New FStaticMeshLODModel()
                    _extraLod.Read(reader, profile)
                End If
                ' At most one of the two arrays is present; the trailing Int32 after them is read
                ' whenever the profile has an extra LOD.
                If profile.Mesh.StaticMesh.HasExtraLodIntArray Then
                    _extraLodIntArray = New TArray(Of Int32ArrayItem)()
                    _extraLodIntArray.Read(reader, profile)
                ElseIf profile.Mesh.StaticMesh.HasExtraLodFStaticMeshUnk5Array Then
                    _extraLodFStaticMeshUnk5Array = New TArray(Of FStaticMeshUnk5)()
                    _extraLodFStaticMeshUnk5Array.Read(reader, profile)
                End If
                _extraLodf74 = reader.ReadInt32(IODataType.Any)
            End If
            If profile.Mesh.StaticMesh.HasUnknownIntBeforeLods Then _unknownIntBeforeLods = reader.ReadInt32(IODataType.Any)
            _lods = New TArray(Of FStaticMeshLODModel)()
            _lods.Read(reader, profile)
            ' Keeps whatever lies between the current position and _endOffset, e.g. position 5000
            ' and end 5016 give 16 bytes; a size of zero or less stores an empty array instead.
            Dim unsupportedRange = DataRange.FromOffsets(reader.Position, _endOffset)
            If unsupportedRange.Size > 0 Then
                _extraData = reader.ReadBytes(unsupportedRange.Size)
            Else
                _extraData = {}
            End If
            ' Set last, so an exception during parsing leaves the body marked unloaded.
            _isDataLoaded = True
        End Sub
        ''' <summary>
        ''' Mirrors ReadWithLoadMode field by field, with the properties written first.
        ''' </summary>
        Protected Overrides Sub WriteData(writer As IUBinaryWriter, profile As IPackageProfile)
            If Not profile.Mesh.StaticMesh.IsSupported Then Throw New NotSupportedException(profile.Mesh.StaticMesh.UnsupportedProfileMessage)
            WriteProperties(writer, profile)
            If profile.Mesh.StaticMesh.HasBoundsAndBodySetup Then
                _bounds.Write(writer, profile)
                _bodySetup.Write(writer, profile)
            End If
            If profile.Mesh.StaticMesh.HasExtraBodySetup Then
                _extraBodySetup.Write(writer, profile)
            End If
            If profile.Mesh.StaticMesh.HasLegacyKDOPNodes Then
                _legacyNodes.Write(writer, profile)
            ElseIf profile.Mesh.StaticMesh.HaskDOPNodesMK Then
                _mkNodes.Write(writer, profile)
            ElseIf profile.Mesh.StaticMesh.HaskDOPNodesBioshock Then
                _bioshockNodes.Write(writer, profile)
            Else
                _nodeBounds.Write(writer, profile)
                _nodes.Write(writer, profile)
            End If
            If profile.Mesh.StaticMesh.HasKDOPTriangles Then
                _triangles.Write(writer, profile)
            End If
            If profile.Mesh.StaticMesh.HasInternalVersion Then
                writer.WriteInt32(_internalVersion)
                If (_internalVersion > 16) AndAlso profile.Mesh.StaticMesh.HasNameArrayIfInternalVersionAbove16 Then
                    _nameArray.Write(writer, profile)
                End If
            End If
            If profile.Mesh.StaticMesh.HasExtraLod Then
                writer.WriteInt32(_extraLodFlag)
                If _extraLodFlag Then
                    _extraLod.Write(writer, profile)
                End If
                If profile.Mesh.StaticMesh.HasExtraLodIntArray Then
                    _extraLodIntArray.Write(writer, profile)
                ElseIf profile.Mesh.StaticMesh.HasExtraLodFStaticMeshUnk5Array Then
                    _extraLodFStaticMeshUnk5Array.Write(writer, profile)
                End If
                writer.WriteInt32(_extraLodf74)
            End If
            If profile.Mesh.StaticMesh.HasUnknownIntBeforeLods Then writer.WriteInt32(_unknownIntBeforeLods)
            _lods.Write(writer, profile)

            ' Trailing bytes are written back unchanged, so data this code does not parse survives
            ' a save.
            If _extraData IsNot Nothing Then
                writer.WriteBytes(_extraData)
            End If

        End Sub

        ''' <summary>
        ''' Returns 0 until the body is loaded; each Int32 field counts 4 bytes, e.g. an internal
        ''' version of 16 with an extra LOD flag of 0 and neither extra array adds 4 + 4 + 4 = 12
        ''' bytes beyond the other parts.
        ''' </summary>
        Private Function GetCalculatedDataSize(profile As IPackageProfile) As Int64
            Dim dataSize As Int64
            If _isDataLoaded Then
                If profile.Mesh.StaticMesh.HasBoundsAndBodySetup Then
                    dataSize += _bounds.GetCalculatedLocalDataSize(profile)
                    dataSize += _bodySetup.GetCalculatedLocalDataSize(profile)
                End If
                If profile.Mesh.StaticMesh.HasExtraBodySetup Then
                    dataSize += _extraBodySetup.GetCalculatedLocalDataSize(profile)
                End If
                If profile.Mesh.StaticMesh.HasLegacyKDOPNodes Then
                    dataSize += _legacyNodes.GetCalculatedLocalDataSize(profile)
                ElseIf profile.Mesh.StaticMesh.HaskDOPNodesMK Then
                    dataSize += _mkNodes.GetCalculatedLocalDataSize(profile)
                ElseIf profile.Mesh.StaticMesh.HaskDOPNodesBioshock Then
                    dataSize += _bioshockNodes.GetCalculatedLocalDataSize(profile)
                Else
                    dataSize += _nodeBounds.GetCalculatedLocalDataSize(profile)
                    dataSize += _nodes.GetCalculatedLocalDataSize(profile)
                End If
                If profile.Mesh.StaticMesh.HasKDOPTriangles Then
                    dataSize += _triangles.GetCalculatedLocalDataSize(profile)
                End If
                If profile.Mesh.StaticMesh.HasInternalVersion Then
                    dataSize += 4
                    If (_internalVersion > 16) AndAlso profile.Mesh.StaticMesh.HasNameArrayIfInternalVersionAbove16 Then
                        dataSize += _nameArray.GetCalculatedLocalDataSize(profile)
                    End If
                End If
                If profile.Mesh.StaticMesh.HasExtraLod Then
                    dataSize += 4
                    If _extraLodFlag Then
                        dataSize += _extraLod.GetCalculatedLocalDataSize(profile)
                    End If
                    If profile.Mesh.StaticMesh.HasExtraLodIntArray Then
                        dataSize += _extraLodIntArray.GetCalculatedLocalDataSize(profile)
                    ElseIf profile.Mesh.StaticMesh.HasExtraLodFStaticMeshUnk5Array Then
                        dataSize += _extraLodFStaticMeshUnk5Array.GetCalculatedLocalDataSize(profile)
                    End If
                    dataSize += 4
                End If
                If profile.Mesh.StaticMesh.HasUnknownIntBeforeLods Then dataSize += 4
                dataSize += _lods.GetCalculatedLocalDataSize(profile)
                If _extraData IsNot Nothing Then dataSize += _extraData.Length
            End If
            Return dataSize
        End Function
    End Class
End Namespace
