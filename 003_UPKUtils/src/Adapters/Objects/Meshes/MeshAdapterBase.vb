Imports UPK.Utils.Adapters.Objects.Properties

Namespace Adapters.Objects.Meshes


#Region "Class MeshAdapterBase"

    ''' <summary>
    ''' Base for mesh exports. It loads full data on demand, caches the distinct material
    ''' references, and keeps LOD data offsets consistent when a LOD's geometry is replaced.
    ''' </summary>
    Public MustInherit Class MeshAdapterBase
        Inherits ObjectAdapter
        Implements IMeshAdapter

#Region "Fields"

        Protected _isDataLoaded As Boolean
        Private _uniqueMaterialRefs As IEnumerable(Of IObjectReferenceAdapter)

#End Region

#Region "Constructors"

        Public Sub New(
            package As IPackageAdapter,
            adapterFactory As IAdapterFactory,
            objectDescriptor As ObjectDescriptors.IObjectDescriptor,
            value As IObjectExportAdapter)

            MyBase.New(package, adapterFactory, objectDescriptor, value)

        End Sub

#End Region

#Region "Methods"

        Public Function GetUniqueMaterialReferences() As IEnumerable(Of IObjectReferenceAdapter) Implements IMeshAdapter.GetUniqueMaterialReferences

            ' The result is cached until ResetUniqueMaterialReferences or ClearData clears it. A
            ' section calls the reset whenever its material changes.
            If _uniqueMaterialRefs Is Nothing Then

                ' Sections come from fully loaded data. This is a no-op once the data are loaded.
                LoadData()

                ' Sections without a material are skipped, so a mesh with no materials gives an
                ' empty result.
                Dim materialRefs = GetLODs().SelectMany(Function(x) x.GetMeshSections().Where(Function(s) s.MaterialReference IsNot Nothing).Select(Function(s) s.MaterialReference)).ToArray()
                Dim uniqueMaterialIndices = materialRefs.Select(Function(x) x.Value.Index).Distinct().ToArray()

                ' Keeps the first reference seen for each export index, in order of first
                ' appearance. For example, sections using indices 3, 5, 3 yield two references,
                ' for 3 and 5.
                _uniqueMaterialRefs = uniqueMaterialIndices.Select(Function(x) materialRefs.First(Function(y) y.Value.Index = x)).ToArray()

            End If

            Return _uniqueMaterialRefs

        End Function

        Public Sub ResetUniqueMaterialReferences() Implements IMeshAdapter.ResetUniqueMaterialReferences
            _uniqueMaterialRefs = Nothing
        End Sub

        Public Overrides Sub Read(
            reader As Utils.IO.Readers.IUBinaryReader,
            profile As PackageProfiles.IPackageProfile)

            Read(reader, profile, False)

        End Sub

        Public Overloads Sub Read(
            reader As Utils.IO.Readers.IUBinaryReader,
            profile As PackageProfiles.IPackageProfile,
            loadData As Boolean) Implements IMeshAdapter.Read

            ' The start position is taken before reading so that EndRead gets the span actually
            ' consumed.
            Dim start = reader.Position

            ReadWithLoadMode(reader, profile, loadData)

            EndRead(start, reader.Position, profile)

        End Sub

        Public Function GetIsShadowEnabled(lodIndex As Integer, sectionIndex As Integer) As Boolean? Implements IMeshAdapter.GetIsShadowEnabled

            GetIsShadowEnabled = Nothing

            Dim shadowCastingProperty = GetEnableShadowCastingProperty(lodIndex)

            ' Nothing means no flag is stored for this section: there is no LODInfo, the LOD is
            ' missing, or the index is past the flag array.
            If shadowCastingProperty IsNot Nothing AndAlso sectionIndex < shadowCastingProperty.Count Then
                ' Any nonzero byte counts as enabled.
                GetIsShadowEnabled = (shadowCastingProperty.ValueAsBytes(sectionIndex) > 0)
            End If

        End Function

        Public Overridable Sub UpdateMeshSectionIsShadowEnabled(lodIndex As Integer, sectionIndex As Integer, isShadowEnabled As Boolean) Implements IMeshAdapter.UpdateMeshSectionIsShadowEnabled

            Dim shadowCastingProperty = GetEnableShadowCastingProperty(lodIndex)

            If shadowCastingProperty IsNot Nothing AndAlso sectionIndex < shadowCastingProperty.Count Then
                ' Writes 1 or 0. Requests outside the stored flags are ignored.
                shadowCastingProperty.ValueAsBytes(sectionIndex) = CByte(If(isShadowEnabled, 1, 0))
            End If

        End Sub

        Public Sub LoadGeometryData(
            lodIndex As Integer,
            data As Utils.Meshes.IExtendedGeometryData,
            boneMap As Utils.Meshes.IBoneMap,
            updateBonePositions As Boolean) Implements IMeshAdapter.LoadGeometryData

            'We have to store the initial size as we have to take also
            'array size fields etc. into account
            Dim initialSize = GetCalculatedLocalDataSize(_package.Profile)

            If updateBonePositions Then
                UpdateSkeleton(data)
            End If

            'We set the section count here explicitly as the number
            'of sections may decrease due to the mesh reduction algorithm.
            UpdateMeshSectionCount(lodIndex, data.SectionTriangleCounts.Count())

            'We have to consider that section count field sizes may change during reduction yet.
            Dim sizeDiff = GetCalculatedLocalDataSize(_package.Profile) - initialSize

            'We have to check if size diff is not 0 to make sure that there were actually any changes at all
            'otherwise we would unnecessarily try and shift data even if data shift is 0
            If sizeDiff <> 0 Then
                ' The size change comes from resizing bEnableShadowCasting inside LODInfo, so
                ' every LOD is shifted, including lodIndex itself.
                GetLODs().ToList().ForEach(Sub(x) x.ShiftData(sizeDiff))
            End If

            ' Re-measure after the first shift so that the next difference covers only the new
            ' geometry. For example, 1000 bytes before, 998 after the flag resize (every LOD
            ' shifted by -2), then 1400 after loading, so LODs after this one shift by +402.
            initialSize = GetCalculatedLocalDataSize(_package.Profile)

            ' This LOD's own data is rewritten here, so only LODs with a higher index are shifted
            ' afterwards.
            GetLODs().ElementAtOrDefault(lodIndex).LoadGeometryData(data, boneMap)

            'We calculate the correct data shift that we have to apply on the local data.
            sizeDiff = GetCalculatedLocalDataSize(_package.Profile) - initialSize

            'We have to check if size diff is not 0 to make sure that there were actually any changes at all
            'otherwise we would unnecessarily try and shift data even if data shift is 0
            If sizeDiff <> 0 Then
                'Then we are going to update data of all lower LODs (higher LOD index).
                GetLODs().Where(Function(x) x.LODIndex > lodIndex).ToList().ForEach(Sub(x) x.ShiftData(sizeDiff))
            End If

        End Sub

        Public Overrides Sub ClearData()
            MyBase.ClearData()

            ' Drops the cached references together with the data, so stale references are never
            ' returned.
            _uniqueMaterialRefs = Nothing

        End Sub

        Protected Overrides Sub ReadAllData(
            reader As Utils.IO.Readers.IUBinaryReader,
            profile As PackageProfiles.IPackageProfile)

            ReadWithLoadMode(reader, profile, True)

        End Sub

        Protected Sub LoadData()

            If _isDataLoaded Then
                Return
            End If

            ' Re-reads this export from its serialized offset in full-data mode.
            Using reader = _package.CreateReader(_value.SerializedData.Offset)
                Read(reader, _package.Profile, True)
            End Using

        End Sub

        Private Sub UpdateMeshSectionCount(
            lodIndex As Integer,
            sectionCount As Integer)

            'LODInfo will be always defined for UDK, and we need it here as we can
            'be sure that in UDK the length of the bEnableShadowCasting is equal to the section count
            Dim lodInfoProp = Me.GetProperty(Of FObjectObjectArrayPropertyAdapter)(UConstants.MeshProperties.LODInfo)

            ' When there is no LODInfo entry for this LOD, there are no flags to resize.
            If lodInfoProp Is Nothing OrElse lodIndex >= lodInfoProp.Count Then
                Return
            End If

            Dim enableShadowCastingProperty = lodInfoProp.Items(lodIndex).Properties.GetProperty(Of FObjectArrayPropertyAdapter)(UConstants.MeshProperties.bEnableShadowCasting)

            If enableShadowCastingProperty IsNot Nothing Then
                ' The difference is negative when reduction drops sections. For example, 4 stored
                ' flags and 3 sections give -1.
                Dim sectionCountDifference = sectionCount - enableShadowCastingProperty.ValueAsBytes.Length

                If sectionCountDifference <> 0 Then
                    enableShadowCastingProperty.ResizeBytes(sectionCount)

                    ' Each flag is one byte, so the stored data size moves by exactly the section
                    ' difference. For example, 120 becomes 119. The size is only written back when
                    ' the tag carries one.
                    If lodInfoProp.Tag.HasPropertyDataSize Then
                        lodInfoProp.Tag.UpdatePropertyDataSize(lodInfoProp.Tag.PropertyDataSize + sectionCountDifference)
                    End If
                End If

            End If

        End Sub

        ''' <summary>
        ''' Returns Nothing when LODInfo is absent or lodIndex is outside it.
        ''' </summary>
        Private Function GetEnableShadowCastingProperty(lodIndex As Integer) As FObjectArrayPropertyAdapter
            GetEnableShadowCastingProperty = Nothing

            Dim lodInfoProp = Me.GetProperty(Of FObjectObjectArrayPropertyAdapter)(UConstants.MeshProperties.LODInfo)

            If lodInfoProp IsNot Nothing AndAlso lodIndex < lodInfoProp.Count Then
                Return lodInfoProp.Items(lodIndex).Properties.GetProperty(Of FObjectArrayPropertyAdapter)(UConstants.MeshProperties.bEnableShadowCasting)
            End If

        End Function

#End Region

#Region "Abstract Methods"

        Public MustOverride Function GetBoneName() As INameAdapter Implements Meshes.IMeshAdapter.GetBoneName
        Public MustOverride Function GetSkeletonBoneNames() As IEnumerable(Of INameAdapter) Implements Meshes.IMeshAdapter.GetSkeletonBoneNames

        Public MustOverride Function GetBodySetupReference() As IObjectReferenceAdapter Implements Meshes.IMeshAdapter.GetBodySetupReference
        Public MustOverride Function GetMaterialReferences() As IEnumerable(Of IObjectReferenceAdapter) Implements Meshes.IMeshAdapter.GetMaterialReferences

        Public MustOverride Function GetLODs() As IEnumerable(Of IMeshLODAdapter) Implements Meshes.IMeshAdapter.GetLODs
        Public MustOverride Sub UpdateMeshSectionMaterial(
            lodIndex As Integer,
            sectionIndex As Integer,
            materialIndex As Integer?,
            originalRef As IObjectReferenceAdapter,
            newRef As IObjectReferenceAdapter) Implements Meshes.IMeshAdapter.UpdateMeshSectionMaterial

        Public MustOverride Function GetIndexedBones() As IEnumerable(Of Utils.Meshes.IBone) Implements Meshes.IMeshAdapter.GetIndexedBones

        Protected MustOverride Sub ReadWithLoadMode(
            reader As Utils.IO.Readers.IUBinaryReader,
            profile As PackageProfiles.IPackageProfile,
            loadData As Boolean)

        Protected MustOverride Sub UpdateSkeleton(data As Utils.Meshes.IExtendedGeometryData)

#End Region

    End Class
#End Region

End Namespace
