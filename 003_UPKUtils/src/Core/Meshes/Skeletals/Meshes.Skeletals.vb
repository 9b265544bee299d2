' Reads, writes and sizes the binary records of skeletal meshes: legacy vertices, material bones,
' a four-value record, mesh bones, name-and-integer pairs and a reference skeleton. Each class
' derives from FileDataBase and overrides ReadData, WriteData and GetCalculatedLocalDataSize,
' which must stay in step: fields are written in the order and under the same profile flags they
' were read with, and the size counts exactly those bytes. The IPackageProfile passed to every
' call decides which optional fields exist, and several readers and writers throw
' NotSupportedException when the profile marks their record unsupported. FLegacyVertexBase leaves
' the UV set count, colour presence and bone-weight encoding to subclasses.
Imports System.Runtime.CompilerServices
Imports UPK.Utils.Adapters
Imports UPK.Utils.IO
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.Meshes
Imports UPK.Utils.PackageProfiles

Namespace Core.Meshes.Skeletals

    '========================================================================================
    '==================================== Vertex variants ===================================
    Public MustInherit Class FLegacyVertexBase
        Inherits FileDataBase

        Implements IVertex

        ''' <summary>
        ''' Stored uncompressed; GetPos returns it without using the mesh origin or extension.
        ''' </summary>
        Public Property Pos As FVector
        Public Property Tangent As FPackedNormal Implements IVertex.Tangent
        Public Property Binormal As FPackedNormal Implements IVertex.Binormal
        Public Property Normal As FPackedNormal Implements IVertex.Normal
        ''' <summary>
        ''' Holds one entry per UV set, in set order; its length decides how many UV values
        ''' WriteData emits.
        ''' </summary>
        Public Property UV As IEnumerable(Of FMeshUVFloat)
        ''' <summary>
        ''' Left unset when the profile has no vertex colour; it is then never read, written or
        ''' sized.
        ''' </summary>
        Public Property Color As FColor

        Public Sub New()
        End Sub
        ''' <summary>
        ''' Builds a vertex from in-memory geometry rather than from a stream. GetNumUVSets and
        ''' GetHasColor are overridable calls made from this base constructor, so a derived override
        ''' runs before the derived constructor body and should depend only on the profile. Bone
        ''' indices and weights are not filled here.
        ''' </summary>
        Public Sub New(index As Int32, data As IExtendedGeometryData, tangentFactory As IUE3TangentSpaceFactory, profile As IPackageProfile)
            ' Fetch the vertex data from the geometry data
            _Pos = data.Vertices(index)

            Dim tangents = tangentFactory.GetTangentSpace(index, True)
            _Tangent = tangents.Tangent
            _Binormal = tangents.Binormal
            _Normal = tangents.Normal

            ' Appending and copying to a new array on each pass leaves _UV with exactly
            ' GetNumUVSets entries, e.g. two sets give UV(0) from set 0 and UV(1) from set 1 of
            ' this vertex.
            _UV = New FMeshUVFloat() {}
            For i = 0 To GetNumUVSets(profile) - 1
                _UV = _UV.Append(data.GetVertexUV(i, index)).ToArray
            Next

            ' Colour is fetched only when the profile says vertices carry one, matching what
            ' ReadData and WriteData expect.
            If GetHasColor(profile) Then
                _Color = data.VertexColors(index)
            End If
        End Sub

        ''' <summary>
        ''' Subclass hooks: the UV set count and colour flag must return the same values for a given
        ''' profile in read, write and size, or the stream will misalign.
        ''' </summary>
        Protected MustOverride Function GetNumUVSets(profile As IPackageProfile) As Integer
        Protected MustOverride Function GetHasColor(profile As IPackageProfile) As Boolean
        ''' <summary>
        ''' Bone-weight data always comes last in the vertex, after position, tangent basis, UVs and
        ''' optional colour.
        ''' </summary>
        Protected MustOverride Sub ReadBoneWeightData(reader As IUBinaryReader, profile As IPackageProfile)
        Protected MustOverride Sub WriteBoneWeightData(writer As IUBinaryWriter, profile As IPackageProfile)
        Protected MustOverride Function GetCalculatedBoneWeightDataSize(profile As IPackageProfile) As Long

        Public MustOverride ReadOnly Property BoneIndices As Byte() Implements IVertex.BoneIndices
        Public MustOverride ReadOnly Property BoneWeights As Byte() Implements IVertex.BoneWeights
        ''' <summary>
        ''' Part of the IVertex contract, together with the two read-only arrays above.
        ''' </summary>
        Public MustOverride Overloads Sub SetBoneWeights(boneIndices As Byte(), boneWeights As Byte()) Implements IVertex.SetBoneWeights

        ''' <summary>
        ''' Field order on disk: position, tangent, binormal, normal, each UV set, optional colour,
        ''' then subclass bone-weight data.
        ''' </summary>
        Protected Overrides Sub ReadData(reader As IUBinaryReader, profile As IPackageProfile)
            ' The whole vertex is refused for profiles where this record is not supported, before
            ' any bytes are consumed.
            If Not profile.Mesh.FSoftVertex.IsSupported Then
                Throw New NotSupportedException(profile.Mesh.FSoftVertex.UnsupportedProfileMessage)
            End If

            _Pos = New FVector
            _Pos.Read(reader, profile)

            _Tangent = New FPackedNormal
            _Tangent.Read(reader, profile)

            _Binormal = New FPackedNormal
            _Binormal.Read(reader, profile)

            _Normal = New FPackedNormal
            _Normal.Read(reader, profile)

            ' Starting from an empty array keeps _UV non-null even when the profile has zero UV
            ' sets.
            _UV = New FMeshUVFloat() {}
            For i = 0 To GetNumUVSets(profile) - 1
                Dim tmp As New FMeshUVFloat
                tmp.Read(reader, profile)
                _UV = _UV.Append(tmp).ToArray()
            Next

            If GetHasColor(profile) Then
                _Color = New FColor
                _Color.Read(reader, profile)
            End If

            ReadBoneWeightData(reader, profile)
        End Sub

        ''' <summary>
        ''' Must emit the same sequence ReadData consumes; the support check mirrors the read side.
        ''' </summary>
        Protected Overrides Sub WriteData(writer As IUBinaryWriter, profile As IPackageProfile)
            If Not profile.Mesh.FSoftVertex.IsSupported Then
                Throw New NotSupportedException(profile.Mesh.FSoftVertex.UnsupportedProfileMessage)
            End If

            _Pos.Write(writer, profile)
            _Tangent.Write(writer, profile)
            _Binormal.Write(writer, profile)
            _Normal.Write(writer, profile)

            ' Loops over the stored UV count rather than GetNumUVSets, so the array must hold
            ' exactly the profile's set count for the output to read back correctly.
            For i = 0 To _UV.Count() - 1
                _UV(i).Write(writer, profile)
            Next

            ' Colour is written only under the same profile test used when reading; a vertex built
            ' with colour off has no value to write.
            If GetHasColor(profile) Then
                _Color.Write(writer, profile)
            End If

            WriteBoneWeightData(writer, profile)
        End Sub

        ''' <summary>
        ''' Sums the same parts WriteData emits, in the same conditions, so it must change whenever
        ''' WriteData does.
        ''' </summary>
        Public Overrides Function GetCalculatedLocalDataSize(profile As IPackageProfile) As Long
            Dim result As Long = 0
            result += _Pos.GetCalculatedLocalDataSize(profile)
            result += _Tangent.GetCalculatedLocalDataSize(profile)
            result += _Binormal.GetCalculatedLocalDataSize(profile)
            result += _Normal.GetCalculatedLocalDataSize(profile)
            result += _UV.Sum(Function(x) x.GetCalculatedLocalDataSize(profile))

            If GetHasColor(profile) Then
                result += _Color.GetCalculatedLocalDataSize(profile)
            End If

            result += GetCalculatedBoneWeightDataSize(profile)

            Return result
        End Function

        Public Function GetPos(meshOrigin As FVector, meshExtension As FVector) As FVector Implements IVertex.GetPos
            Return _Pos
        End Function

        Public Function GetUV(index As Int32) As FMeshUVFloat Implements IVertex.GetUV
            ' The null-conditional access yields Nothing when no UV array has been assigned.
            Return _UV?(index)
        End Function

        Public Function GetColor() As FColor Implements IVertex.GetColor
            Return _Color
        End Function
    End Class

    '========================================================================================
    '==================================== Material bone ===================================
    Public Class FMaterialBone
        Inherits FileDataBase

        ''' <summary>
        ''' Present on disk only when the profile's HasBone flag is set.
        ''' </summary>
        Public Property Bone As Int32
        Public Property Param As UNameIndex
        ''' <summary>
        ''' Each optional array holds six 32-bit integers when its profile flag is on.
        ''' </summary>
        Public Property F1intArray As IEnumerable(Of Int32) 'Array
        Public Property F2intArray As IEnumerable(Of Int32) 'Array

        ''' <summary>
        ''' Only Param contributes a name reference; the integer fields hold none.
        ''' </summary>
        Public Overrides Function GetNameIndices(profile As IPackageProfile) As IEnumerable(Of UNameIndex)
            Return Param.GetNameIndices(profile)
        End Function

        ''' <summary>
        ''' Disk order: optional bone index, optional first six-integer block, name reference,
        ''' optional second six-integer block.
        ''' </summary>
        Protected Overrides Sub ReadData(reader As IUBinaryReader, profile As IPackageProfile)
            If Not profile.Mesh.FMaterialBone.IsSupported Then
                Throw New NotSupportedException(profile.Mesh.FMaterialBone.UnsupportedProfileMessage)
            End If

            If profile.Mesh.FMaterialBone.HasBone Then
                Bone = reader.ReadInt32(IODataType.Any)
            End If

            If profile.Mesh.FMaterialBone.HasF1intArray Then
                ' Rebuilt by appending, giving exactly six values read in stream order.
                F1intArray = New Integer() {}
                For i = 0 To 5
                    F1intArray = F1intArray.Append(reader.ReadInt32(IODataType.Any)).ToArray()
                Next
            End If


            Param = New UNameIndex
            Param.Read(reader, profile)


            If profile.Mesh.FMaterialBone.HasF2intArray Then
                F2intArray = New Integer() {}
                For i = 0 To 5
                    F2intArray = F2intArray.Append(reader.ReadInt32(IODataType.Any)).ToArray()
                Next
            End If
        End Sub

        ''' <summary>
        ''' Writes every element of each enabled array, so each must contain six values to agree
        ''' with the read layout and with the computed size.
        ''' </summary>
        Protected Overrides Sub WriteData(writer As IUBinaryWriter, profile As IPackageProfile)
            If Not profile.Mesh.FMaterialBone.IsSupported Then
                Throw New NotSupportedException(profile.Mesh.FMaterialBone.UnsupportedProfileMessage)
            End If

            If profile.Mesh.FMaterialBone.HasBone Then
                writer.WriteInt32(Bone)
            End If

            If profile.Mesh.FMaterialBone.HasF1intArray Then
                _F1intArray.ToList.ForEach(Sub(x) writer.WriteInt32(x))
            End If

            Param.Write(writer, profile)

            If profile.Mesh.FMaterialBone.HasF2intArray Then
                _F2intArray.ToList.ForEach(Sub(x) writer.WriteInt32(x))
            End If
        End Sub

        ''' <summary>
        ''' Fixed parts are 4 bytes for the bone and 24 (six times 4) for each integer block; with
        ''' all flags on and a name of P bytes the total is 52 + P.
        ''' </summary>
        Public Overrides Function GetCalculatedLocalDataSize(profile As IPackageProfile) As Long
            Dim result As Int64

            If profile.Mesh.FMaterialBone.HasBone Then
                result += 4
            End If

            If profile.Mesh.FMaterialBone.HasF1intArray Then
                result += 24
            End If

            result += Param.GetCalculatedLocalDataSize(profile)

            If profile.Mesh.FMaterialBone.HasF2intArray Then
                result += 24
            End If

            Return result
        End Function
    End Class

    '========================================================================================
    '==================================== FMesh3Unk4_MK ===================================
    Public Class FMesh3Unk4_MK
        Inherits FileDataBase

        ''' <summary>
        ''' Always four 16-bit values, whatever the profile.
        ''' </summary>
        Public Property Data As IEnumerable(Of UInt16)

        Protected Overrides Sub ReadData(reader As IUBinaryReader, profile As IPackageProfile)
            Me.Data = New UShort() {}
            For i = 0 To 3
                Me.Data = Me.Data.Append(reader.ReadUInt16).ToArray()
            Next
        End Sub

        ''' <summary>
        ''' Indexes positions 0 to 3, so Data must contain at least four values before writing.
        ''' </summary>
        Protected Overrides Sub WriteData(writer As IUBinaryWriter, profile As IPackageProfile)
            For i = 0 To 3
                writer.WriteUInt16(Me.Data(i))
            Next
        End Sub

        ''' <summary>
        ''' Four UInt16 values at 2 bytes each.
        ''' </summary>
        Public Overrides Function GetCalculatedLocalDataSize(profile As IPackageProfile) As Long
            Return 8
        End Function
    End Class

    '========================================================================================
    '==================================== Mesh Bone ===================================
    <DebuggerDisplay("{ToString()}")>
    Public Class FMeshBone
        Inherits FileDataBase

        ''' <summary>
        ''' Not read or written; it must be assigned by the caller before RecursivePrint, which
        ''' matches it against ParentIndex values.
        ''' </summary>
        Public Property Index As Int32
        Public Property Name As UNameIndex
        Public Property Flags As UInt32
        Public Property BonePos As VJointPos
        Public Property ParentIndex As Int32
        Public Property NumChildren As Int32
        Public Property UnknownInt32 As Int32
        ''' <summary>
        ''' Human-readable summary assembled during ReadData and shown by DebuggerDisplay through
        ''' ToString; it is not refreshed when properties change later.
        ''' </summary>
        Public Property ValueString As String

        Public Overrides Function ToString() As String
            Return Me.ValueString
        End Function

        Public Overrides Function GetNameIndices(profile As IPackageProfile) As IEnumerable(Of UNameIndex)
            Return Name.GetNameIndices(profile)
        End Function

        ''' <summary>
        ''' HasBonePosFirst swaps the places of the joint position and the name, with optional flags
        ''' sitting between them either way; NumChildren, ParentIndex and the optional trailing
        ''' integer follow.
        ''' </summary>
        Protected Overrides Sub ReadData(reader As IUBinaryReader, profile As IPackageProfile)
            If Not profile.Mesh.FMeshBone.IsSupported Then
                Throw New NotSupportedException(profile.Mesh.FMeshBone.UnsupportedProfileMessage)
            End If

            If profile.Mesh.FMeshBone.HasBonePosFirst Then
                _BonePos = New VJointPos
                _BonePos.Read(reader, profile)
            Else
                _Name = New UNameIndex
                _Name.Read(reader, profile)
            End If

            If profile.Mesh.FMeshBone.HasFlags Then
                Me.Flags = reader.ReadUInt32(IODataType.Any)
            End If

            If profile.Mesh.FMeshBone.HasBonePosFirst Then
                _Name = New UNameIndex
                _Name.Read(reader, profile)
            Else
                _BonePos = New VJointPos
                _BonePos.Read(reader, profile)
            End If

            ' The summary is started only after both name and position exist, whichever order they
            ' were read in.
            Me.ValueString = $"NameIndex={_Name.NameIndex}, BonePos={_BonePos}"

            If profile.Mesh.FMeshBone.HasFlags Then
                ' Flags are shown as eight-digit lowercase hexadecimal.
                Me.ValueString &= $", Flags={Me.Flags:x8}"
            End If

            If profile.Mesh.FMeshBone.HasNumChildren Then
                Me.NumChildren = reader.ReadInt32(IODataType.Any)
                Me.ValueString &= $", ChildrenCount={Me.NumChildren}"
            End If

            ' ParentIndex is always present regardless of profile.
            Me.ParentIndex = reader.ReadInt32(IODataType.Any)
            Me.ValueString &= $", ParentIndex={Me.ParentIndex}"

            If profile.Mesh.FMeshBone.HasUnknownInt32 Then
                Me.UnknownInt32 = reader.ReadInt32(IODataType.Any)
                Me.ValueString &= $", UnknownInt32={Me.UnknownInt32}"
            End If
        End Sub

        ''' <summary>
        ''' Mirrors ReadData's conditional ordering exactly; writing with a different profile than
        ''' the one read would reorder fields.
        ''' </summary>
        Protected Overrides Sub WriteData(writer As IUBinaryWriter, profile As IPackageProfile)
            If Not profile.Mesh.FMeshBone.IsSupported Then
                Throw New NotSupportedException(profile.Mesh.FMeshBone.UnsupportedProfileMessage)
            End If

            If profile.Mesh.FMeshBone.HasBonePosFirst Then
                Me.BonePos.Write(writer, profile)
            Else
                Me.Name.Write(writer, profile)
            End If

            If profile.Mesh.FMeshBone.HasFlags Then
                writer.WriteUInt32(Me.Flags)
            End If

            If profile.Mesh.FMeshBone.HasBonePosFirst Then
                Me.Name.Write(writer, profile)
            Else
                Me.BonePos.Write(writer, profile)
            End If

            If profile.Mesh.FMeshBone.HasNumChildren Then
                writer.WriteInt32(Me.NumChildren)
            End If

            writer.WriteInt32(Me.ParentIndex)

            If profile.Mesh.FMeshBone.HasUnknownInt32 Then
                writer.WriteInt32(Me.UnknownInt32)
            End If
        End Sub

        ''' <summary>
        ''' Adds the parts in a different order than the stream, which does not matter for a sum:
        ''' name, 4 for flags, joint position, 4 for children, 4 for parent, 4 for the trailing
        ''' integer. With every flag on, that is name plus position plus 16.
        ''' </summary>
        Public Overrides Function GetCalculatedLocalDataSize(profile As IPackageProfile) As Long
            Dim result As Int64 = 0
            result += Name.GetCalculatedLocalDataSize(profile)
            If profile.Mesh.FMeshBone.HasFlags Then
                result += 4
            End If
            result += Me.BonePos.GetCalculatedLocalDataSize(profile)

            If profile.Mesh.FMeshBone.HasNumChildren Then
                result += 4
            End If

            result += 4

            If profile.Mesh.FMeshBone.HasUnknownInt32 Then
                result += 4
            End If

            Return result
        End Function

        ''' <summary>
        ''' Walks the bone hierarchy depth first from this bone, adding a tab to the offset at each
        ''' level. Parent links among different bones must form a tree, since a loop between two
        ''' bones would recurse without end.
        ''' </summary>
        Public Sub RecursivePrint(allbones As List(Of FMeshBone), offset As String, adapterFactory As IAdapterFactory)
            Dim nameValue = adapterFactory.CreateNameAdapter(Me.Name).ToString()
            ' Excluding the bone itself stops a bone whose ParentIndex equals its own Index from
            ' recursing into itself forever.
            Dim childbones = allbones.Where(Function(x) x.ParentIndex = Me.Index AndAlso Not Object.ReferenceEquals(x, Me)).ToArray
            If childbones.Any Then
                Dim newoffset = offset & vbTab
                For Each bone In childbones
                    bone.RecursivePrint(allbones, newoffset, adapterFactory)
                Next
            End If
        End Sub
    End Class

    '========================================================================================
    '==================================== FNameWithInt32 ===================================
    Public Class FNameWithInt32
        Inherits FileDataBase

        Public Property Name As UNameIndex
        Public Property UnknownInt32 As Int32

        ''' <summary>
        ''' The integer field carries no name reference, so only the name is reported.
        ''' </summary>
        Public Overrides Function GetNameIndices(profile As IPackageProfile) As IEnumerable(Of UNameIndex)
            Return Name.GetNameIndices(profile)
        End Function

        Protected Overrides Sub ReadData(reader As IUBinaryReader, profile As IPackageProfile)
            Me.Name = New UNameIndex
            Me.Name.Read(reader, profile)
            Me.UnknownInt32 = reader.ReadInt32(IODataType.Any)
        End Sub

        Protected Overrides Sub WriteData(writer As IUBinaryWriter, profile As IPackageProfile)
            Me.Name.Write(writer, profile)
            writer.WriteInt32(Me.UnknownInt32)
        End Sub

        ''' <summary>
        ''' Depends only on the profile, so every record of this type has the same size: a name
        ''' reference plus 4 bytes.
        ''' </summary>
        Public Shared Function GetTheoreticalDataSize(profile As IPackageProfile) As Long
            Dim result As Int64 = 0
            result += UNameIndex.GetTheoreticalDataSize(profile)
            result += 4

            Return result
        End Function

        ''' <summary>
        ''' Delegates to the shared size because the layout has no variable parts.
        ''' </summary>
        Public Overrides Function GetCalculatedLocalDataSize(profile As IPackageProfile) As Long
            Return GetTheoreticalDataSize(profile)
        End Function
    End Class

    '========================================================================================
    '==================================== Reference Skeleton ===================================
    Public Class FReferenceSkeleton_MK
        Inherits FileDataBase

        ''' <summary>
        ''' Six length-prefixed arrays followed by two single bytes form the whole record; no
        ''' profile flag changes this layout.
        ''' </summary>
        Public Property RefPose As TArray(Of VJointPos)
        Public Property Parentage As TArray(Of Int16ArrayItem)
        Public Property BoneNames As TArray(Of UNameIndex)
        Public Property SubSkeletons As TArray(Of FSubSkeleton_MK)
        Public Property UpperBoneNames As TArray(Of UNameIndex)
        Public Property SkelMirrorTable As TArray(Of FBoneMirrorInfo_MK)
        Public Property SkelMirrorAxis As Byte
        Public Property SkelMirrorFlipAxis As Byte

        ''' <summary>
        ''' Collects names from bone names, sub-skeletons and upper bone names; the pose, parentage
        ''' and mirror table are not included.
        ''' </summary>
        Public Overrides Function GetNameIndices(profile As IPackageProfile) As IEnumerable(Of UNameIndex)
            Dim result As New List(Of UNameIndex)

            result.AddRange(Me.BoneNames.GetNameIndices(profile))
            result.AddRange(Me.SubSkeletons.GetNameIndices(profile))
            result.AddRange(Me.UpperBoneNames.GetNameIndices(profile))

            Return result
        End Function

        ''' <summary>
        ''' Each array is read in turn from a fresh TArray, and this order must match WriteData and
        ''' the size computation.
        ''' </summary>
        Protected Overrides Sub ReadData(reader As IUBinaryReader, profile As IPackageProfile)
            Me.RefPose = New TArray(Of VJointPos)
            Me.RefPose.Read(reader, profile)

            Me.Parentage = New TArray(Of Int16ArrayItem)
            Me.Parentage.Read(reader, profile)

            Me.BoneNames = New TArray(Of UNameIndex)
            Me.BoneNames.Read(reader, profile)

            Me.SubSkeletons = New TArray(Of FSubSkeleton_MK)
            Me.SubSkeletons.Read(reader, profile)

            Me.UpperBoneNames = New TArray(Of UNameIndex)
            Me.UpperBoneNames.Read(reader, profile)

            Me.SkelMirrorTable = New TArray(Of FBoneMirrorInfo_MK)
            Me.SkelMirrorTable.Read(reader, profile)

            ' The two mirror axis values are single raw bytes with no prefix.
            Me.SkelMirrorAxis = reader.ReadByte
            Me.SkelMirrorFlipAxis = reader.ReadByte

        End Sub

        Protected Overrides Sub WriteData(writer As IUBinaryWriter, profile As IPackageProfile)
            Me.RefPose.Write(writer, profile)
            Me.Parentage.Write(writer, profile)
            Me.BoneNames.Write(writer, profile)
            Me.SubSkeletons.Write(writer, profile)
            Me.UpperBoneNames.Write(writer, profile)
            Me.SkelMirrorTable.Write(writer, profile)
            writer.WriteByte(Me.SkelMirrorAxis)
            writer.WriteByte(Me.SkelMirrorFlipAxis)
        End Sub

        ''' <summary>
        ''' Each array reports its own size; the final 1 + 1 accounts for the two axis bytes.
        ''' </summary>
        Public Overrides Function GetCalculatedLocalDataSize(profile As IPackageProfile) As Long
            Dim result As Int64 = 0
            result += Me.RefPose.GetCalculatedLocalDataSize(profile)
            result += Me.Parentage.GetCalculatedLocalDataSize(profile)
            result += Me.BoneNames.GetCalculatedLocalDataSize(profile)
            result += Me.SubSkeletons.GetCalculatedLocalDataSize(profile)
            result += Me.UpperBoneNames.GetCalculatedLocalDataSize(profile)
            result += Me.SkelMirrorTable.GetCalculatedLocalDataSize(profile)
            result += 1 + 1

            Return result
        End Function

    End Class

End Namespace
