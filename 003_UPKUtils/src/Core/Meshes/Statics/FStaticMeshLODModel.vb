' Reads, writes and sizes one level of detail of a static mesh, and converts it to and from the
' shared geometry models. The package profile decides which streams, buffers and raw fields are
' present, so ReadData, WriteData and GetCalculatedLocalDataSize test the same profile flags in
' the same order and must be edited together. GetGeometryData and GetExtendedGeometryData build
' geometry from the section table and merge in the vertex, normal, UV and color streams.
' LoadGeometry pushes edited geometry back, resizing and renumbering the sections before updating
' each stream. Local offset handling is delegated to the leading BulkData block.
Option Strict On
Option Explicit On
Option Infer On

Imports System.Linq
Imports UPK.Utils.Adapters
Imports UPK.Utils.BinaryExports
Imports UPK.Utils.Meshes
Imports UPK.Utils.PackageProfiles
Imports UPK.Utils.IO
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers

Namespace Core.Meshes.Statics

    Public Class FStaticMeshLODModel
        Inherits FileDataBase

        Public Property BulkData As FByteBulkData
        Public Property Sections As TArray(Of FStaticMeshSection)
        Public Property FTRMeshUnkStream As FTRMeshUnkStream
        Public Property MKNormalStream As FStaticMeshNormalStream_MK
        Public Property VertexStream As FStaticMeshVertexStream
        Public Property UVStream As FStaticMeshUVStream
        Public Property ColorStream As FStaticMeshColorStream
        Public Property ShadowVolumeStream As FStaticMeshShadowVolumeStream
        ''' <summary>
        ''' Vertex count stored after the streams when the profile version is 3 or higher.
        ''' LoadGeometry sets it from the incoming vertex list.
        ''' </summary>
        Public Property NumVerts As Integer
        Public Property Int32BeforeIndices As Integer
        Public Property Indices As FIndexBuffer
        Public Property Indices2 As FIndexBuffer
        ''' <summary>
        ''' ReadData fills this with exactly AfterIndicesInt32Count values. WriteData indexes into
        ''' it up to that count, so it needs at least that many items before writing.
        ''' </summary>
        Public Property AfterIndicesInt32s As IEnumerable(Of Integer)
        Public Property Edges As TBulkArray(Of FEdge)
        Public Property fEC As TArray(Of ByteArrayItem)
        Public Property Unk128 As TBulkArray(Of Int32ArrayItem)
        Public Property Int32BeforeIndices3 As Integer
        Public Property Indices3 As FIndexBuffer
        ''' <summary>
        ''' Raw bytes are kept as read and written back unchanged. Their length comes from the
        ''' profile's AfterIndices3UnknownByteCount.
        ''' </summary>
        Public Property AfterIndices3UnknownBytes As Byte()

        Public ReadOnly Property VertexType As VertexType
            Get
                Return VertexStream.VertexType
            End Get
        End Property

        ''' <summary>
        ''' Returns zero when no index buffer is present.
        ''' </summary>
        Public ReadOnly Property MaxTriangleIndex As UInt32
            Get
                Return If(Indices Is Nothing, CUInt(0), Indices.MaxTriangleIndex)
            End Get
        End Property

        ''' <summary>
        ''' Offsets held inside BulkData are shifted by the same increment as this object's own
        ''' offsets, so both stay consistent after the data moves.
        ''' </summary>
        Public Overrides Sub ShiftLocalOffsets(increment As Long, profile As IPackageProfile)
            MyBase.ShiftLocalOffsets(increment, profile)
            BulkData.ShiftLocalOffsets(increment, profile)
        End Sub

        Public Sub UpdateLocalDataOffsets(increment As Long, minOffset As Long?, package As IPackageAdapter)
            BulkData.UpdateLocalDataOffsets(increment, minOffset, package)
        End Sub

        ''' <summary>
        ''' Only BulkData reports local offset records here, so the other members contribute none.
        ''' </summary>
        Public Overrides Function GetLocalOffsetRecords(profile As IPackageProfile) As IEnumerable(Of ILocalOffsetRecord)
            Return BulkData.GetLocalOffsetRecords(profile)
        End Function

        ''' <summary>
        ''' Flattens the references of every section in order. ToArray materializes them so the
        ''' query does not run again on each enumeration.
        ''' </summary>
        Public Overrides Function GetObjectReferences(profile As IPackageProfile) As IEnumerable(Of UObjectReference)
            Return Sections.Items.SelectMany(Function(x) x.GetObjectReferences(profile)).ToArray()
        End Function

        ''' <summary>
        ''' When the vertex stream carries its own UV floats, they count as a single UV set and
        ''' UVStream is not consulted. Otherwise UVStream supplies the count.
        ''' </summary>
        Public ReadOnly Property UVSetCount As Integer
            Get
                If VertexStream.MeshUVFloats IsNot Nothing AndAlso VertexStream.MeshUVFloats.Count > 0 Then
                    Return 1
                Else
                    Return UVStream.UVSetCount
                End If
            End Get
        End Property

        ''' <summary>
        ''' The section vertex range is inclusive: FirstVertexIndex 10 and LastVertexIndex 19 give
        ''' 10 vertices. Stream data is merged on top of the section counts. Triangle indices are
        ''' copied as Integer values only when a non-empty index buffer exists.
        ''' </summary>
        Public Function GetGeometryData() As IGeometryData
            Dim result As New GeometryData()
            With result
                .SectionTriangleCounts = Sections.Items.Select(Function(x) x.FaceCount).ToArray()
                .SectionVertexCounts = Sections.Items.Select(Function(x) x.LastVertexIndex - x.FirstVertexIndex + 1).ToArray()
            End With
            result.MergeGeometry(VertexStream.GetGeometryData)
            If MKNormalStream IsNot Nothing Then
                result.MergeGeometry(MKNormalStream.GetGeometryData)
            End If
            If UVStream IsNot Nothing Then
                result.MergeGeometry(UVStream.GetGeometryData)
            End If
            If Indices IsNot Nothing AndAlso Indices.Indices.Count > 0 Then
                result.TriangleIndices = Indices.Indices.Items.Select(Function(x) CInt(x.Value)).ToArray()
            End If
            Return result
        End Function

        ''' <summary>
        ''' Merges extended data from whichever of the normal, UV and color streams were read. A
        ''' stream that is Nothing adds nothing.
        ''' </summary>
        Public Function GetExtendedGeometryData() As IExtendedGeometryData
            Dim result As New ExtendedGeometryData()
            If MKNormalStream IsNot Nothing Then
                result.MergeGeometry(MKNormalStream.GetExtendedGeometryData)
            End If
            If UVStream IsNot Nothing Then
                result.MergeGeometry(UVStream.GetExtendedGeometryData)
            End If
            If ColorStream IsNot Nothing Then
                result.MergeGeometry(ColorStream.GetExtendedGeometryData)
            End If
            Return result
        End Function

        ''' <summary>
        ''' First matches the section count to the incoming triangle-count list. Surplus sections
        ''' are dropped from the end, and missing ones are cloned from the first section, which
        ''' requires at least one existing section.
        ''' </summary>
        Public Sub LoadGeometry(value As IExtendedGeometryData, profile As IPackageProfile)
            If Sections.Items.Count > value.SectionTriangleCounts.Count Then
                Dim reducedItems = Sections.Items.
                    Take(value.SectionTriangleCounts.Count).
                    ToArray()
                Sections.ReplaceItems(reducedItems, profile)
            ElseIf Sections.Items.Count < value.SectionTriangleCounts.Count Then
                Dim newSectionCount = value.SectionTriangleCounts.Count - Sections.Items.Count
                Dim baseSection = Sections.Items.First()
                For i As Integer = 0 To newSectionCount - 1
                    Dim newSection = baseSection.Clone()
                    Sections.AddItem(newSection)
                Next
            End If

            ' Section ranges are prefix sums of the counts before each section. For triangle
            ' counts {4, 6} and vertex counts {5, 8}, section 1 gets FirstTriangleFaceIndex 4*3 =
            ' 12, FaceCount 6, FirstVertexIndex 5 and LastVertexIndex 5+8-1 = 12.
            NumVerts = value.Vertices.Count
            For i As Integer = 0 To value.SectionTriangleCounts.Count - 1
                Dim section As FStaticMeshSection = Sections.Items(i)
                section.Index = i
                section.FirstTriangleFaceIndex = value.SectionTriangleCounts.Take(i).Sum() * 3
                section.FaceCount = value.SectionTriangleCounts.ElementAtOrDefault(i)
                section.FirstVertexIndex = value.SectionVertexCounts.Take(i).Sum()
                ' If SectionVertexCounts is shorter than SectionTriangleCounts, ElementAtOrDefault
                ' yields 0, leaving LastVertexIndex one below FirstVertexIndex.
                section.LastVertexIndex = section.FirstVertexIndex + value.SectionVertexCounts.ElementAtOrDefault(i) - 1
                ' Only a lone triangle index range is rewritten, to start at the section's first
                ' index and span its face count. Sections with no ranges or several ranges keep
                ' them as they are.
                If section.TriangleIndexRanges IsNot Nothing AndAlso
                    section.TriangleIndexRanges.Count = 1 Then
                    With section.TriangleIndexRanges.Items.First()
                        .Value1 = section.FirstTriangleFaceIndex
                        .Value2 = section.FaceCount
                    End With
                End If
            Next

            ' The streams load after the section table is rebuilt. VertexStream is called
            ' unconditionally, while the others are updated only if they were read.
            VertexStream.LoadGeometry(value, profile)

            If MKNormalStream IsNot Nothing Then
                MKNormalStream.LoadGeometry(value, profile)
            End If

            If UVStream IsNot Nothing Then
                UVStream.LoadGeometry(value, profile)
            End If

            If ColorStream IsNot Nothing Then
                ColorStream.LoadGeometry(value, profile)
            End If

            If Edges IsNot Nothing Then
                ' Edges are rebuilt from the incoming geometry's own edge list rather than
                ' adjusted in place.
                Edges.ReplaceItems(value.GetEdges, profile)
            End If

            If fEC IsNot Nothing Then
                ' Adds one entry per triangle, so 36 indices give 12 items. Enumerable.Repeat
                ' yields the same ByteArrayItem instance for every entry.
                fEC.ReplaceItems(Enumerable.Repeat(New ByteArrayItem(1), value.TriangleIndices.Count \ 3), profile)
            End If

            ' Indices are replaced only when the buffer already holds some. Each value is stored
            ' as a UInt16 item.
            If Indices IsNot Nothing AndAlso Indices.Indices.Count > 0 Then
                Indices.Indices.ReplaceItems(value.TriangleIndices.Select(Function(x) New UInt16ArrayItem(x)).ToArray(), profile)
            End If
        End Sub

        ''' <summary>
        ''' The order of reads here defines the binary layout. WriteData and
        ''' GetCalculatedLocalDataSize mirror it step for step.
        ''' </summary>
        Protected Overrides Sub ReadData(reader As IUBinaryReader,
                                         profile As IPackageProfile)
            If profile.Mesh.FStaticMeshLODModel.IsSupported = False Then
                Throw New NotSupportedException(profile.Mesh.FStaticMeshLODModel.UnsupportedProfileMessage)
            End If
            BulkData = New FByteBulkData()
            If profile.Mesh.FStaticMeshLODModel.IgnoreFByteBulkDataElementCount = True Then
                BulkData.IgnoreElementCount = True
            End If
            BulkData.Read(reader, profile)

            Sections = New TArray(Of FStaticMeshSection)
            Sections.Read(reader, profile)

            ' From version 3, the vertex stream, optional shadow volume, optional normal, UV
            ' stream, optional color and optional extra streams, and a vertex count sit between
            ' the sections and the index buffer. Older versions go straight to the indices.
            If profile.Mesh.FStaticMeshLODModel.Version >= 3 Then

                VertexStream = New FStaticMeshVertexStream()
                VertexStream.Read(reader, profile)

                ' The profile places the shadow volume stream either right after the vertex stream
                ' or after the other streams. Both positions fill the same property.
                If profile.Mesh.FStaticMeshLODModel.HasShadowVolumeStreamAfterVertexStream Then
                    ShadowVolumeStream = New FStaticMeshShadowVolumeStream()
                    ShadowVolumeStream.Read(reader, profile)
                End If

                If profile.Mesh.FStaticMeshLODModel.HasMKNormalStream Then
                    MKNormalStream = New FStaticMeshNormalStream_MK()
                    MKNormalStream.Read(reader, profile)
                End If

                UVStream = New FStaticMeshUVStream()
                UVStream.Read(reader, profile)

                If profile.Mesh.FStaticMeshLODModel.HasColorStream Then
                    ColorStream = New FStaticMeshColorStream()
                    ColorStream.Read(reader, profile)
                End If

                If profile.Mesh.FStaticMeshLODModel.HasFTRMeshUnkStream Then
                    Me.FTRMeshUnkStream = New FTRMeshUnkStream()
                    Me.FTRMeshUnkStream.Read(reader, profile)
                End If

                If profile.Mesh.FStaticMeshLODModel.HasShadowVolumeStream Then
                    ShadowVolumeStream = New FStaticMeshShadowVolumeStream()
                    ShadowVolumeStream.Read(reader, profile)
                End If

                NumVerts = reader.ReadInt32(IODataType.Any)
            End If

            If profile.Mesh.FStaticMeshLODModel.HasInt32BeforeIndices Then
                Int32BeforeIndices = reader.ReadInt32(IODataType.Any)
            End If

            Indices = New FIndexBuffer()
            Indices.Read(reader, profile)

            If profile.Mesh.FStaticMeshLODModel.HasIndices2 Then
                Indices2 = New FIndexBuffer()
                Indices2.Read(reader, profile)
            End If

            ' Reads exactly the profile's count of Int32 values, appending each in turn.
            If profile.Mesh.FStaticMeshLODModel.AfterIndicesInt32Count > 0 Then
                AfterIndicesInt32s = New Integer() {}
                For i As Integer = 0 To profile.Mesh.FStaticMeshLODModel.AfterIndicesInt32Count - 1
                    AfterIndicesInt32s = AfterIndicesInt32s.Append(reader.ReadInt32(IODataType.Any)).ToArray()
                Next
            End If

            ' Edges and fEC are read together under a single flag and written the same way.
            If profile.Mesh.FStaticMeshLODModel.HasEdges Then
                Edges = New TBulkArray(Of FEdge)
                Edges.Read(reader, profile)

                fEC = New TArray(Of ByteArrayItem)
                fEC.Read(reader, profile)
            End If

            If profile.Mesh.FStaticMeshLODModel.HasUnk128Int32BulkArray Then
                Unk128 = New TBulkArray(Of Int32ArrayItem)
                Unk128.Read(reader, profile)
            End If

            If profile.Mesh.FStaticMeshLODModel.HasInt32BeforeIndices3 Then
                Int32BeforeIndices3 = reader.ReadInt32(IODataType.Any)
            End If

            If profile.Mesh.FStaticMeshLODModel.HasIndices3 Then
                Indices3 = New FIndexBuffer()
                Indices3.Read(reader, profile)
            End If

            If profile.Mesh.FStaticMeshLODModel.AfterIndices3UnknownByteCount > 0 Then
                AfterIndices3UnknownBytes = reader.ReadBytes(profile.Mesh.FStaticMeshLODModel.AfterIndices3UnknownByteCount)
            End If
        End Sub

        ''' <summary>
        ''' Writes fields in the order ReadData reads them, under the same profile flags. Every
        ''' member the profile enables must be set, because none of them is checked for Nothing
        ''' here.
        ''' </summary>
        Protected Overrides Sub WriteData(writer As IUBinaryWriter,
                                          profile As IPackageProfile)
            If profile.Mesh.FStaticMeshLODModel.IsSupported = False Then
                Throw New NotSupportedException(profile.Mesh.FStaticMeshLODModel.UnsupportedProfileMessage)
            End If
            BulkData.Write(writer, profile)
            Sections.Write(writer, profile)

            If profile.Mesh.FStaticMeshLODModel.Version >= 3 Then

                VertexStream.Write(writer, profile)

                If profile.Mesh.FStaticMeshLODModel.HasShadowVolumeStreamAfterVertexStream Then
                    ShadowVolumeStream.Write(writer, profile)
                End If

                If profile.Mesh.FStaticMeshLODModel.HasMKNormalStream Then
                    MKNormalStream.Write(writer, profile)
                End If

                UVStream.Write(writer, profile)

                If profile.Mesh.FStaticMeshLODModel.HasColorStream Then
                    ColorStream.Write(writer, profile)
                End If

                If profile.Mesh.FStaticMeshLODModel.HasFTRMeshUnkStream Then
                    Me.FTRMeshUnkStream.Write(writer, profile)
                End If

                If profile.Mesh.FStaticMeshLODModel.HasShadowVolumeStream Then
                    ShadowVolumeStream.Write(writer, profile)
                End If

                writer.WriteInt32(NumVerts)
            End If

            If profile.Mesh.FStaticMeshLODModel.HasInt32BeforeIndices Then
                writer.WriteInt32(Int32BeforeIndices)
            End If

            Indices.Write(writer, profile)

            If profile.Mesh.FStaticMeshLODModel.HasIndices2 Then
                Indices2.Write(writer, profile)
            End If

            ' Writes exactly AfterIndicesInt32Count values, and nothing when the count is zero.
            For i As Integer = 0 To profile.Mesh.FStaticMeshLODModel.AfterIndicesInt32Count - 1
                writer.WriteInt32(AfterIndicesInt32s(i))
            Next

            If profile.Mesh.FStaticMeshLODModel.HasEdges Then
                Edges.Write(writer, profile)

                fEC.Write(writer, profile)
            End If

            If profile.Mesh.FStaticMeshLODModel.HasUnk128Int32BulkArray Then
                Unk128.Write(writer, profile)
            End If

            If profile.Mesh.FStaticMeshLODModel.HasInt32BeforeIndices3 Then
                writer.WriteInt32(Int32BeforeIndices3)
            End If

            If profile.Mesh.FStaticMeshLODModel.HasIndices3 Then
                Indices3.Write(writer, profile)
            End If

            If profile.Mesh.FStaticMeshLODModel.AfterIndices3UnknownByteCount > 0 Then
                writer.WriteBytes(AfterIndices3UnknownBytes)
            End If
        End Sub

        ''' <summary>
        ''' The total must equal the bytes WriteData emits. Each fixed Int32 field counts 4, so a
        ''' version 3 profile with HasInt32BeforeIndices adds 4 for NumVerts and 4 for that field on
        ''' top of the nested sizes.
        ''' </summary>
        Public Overrides Function GetCalculatedLocalDataSize(profile As IPackageProfile) As Long
            Dim result As Long = 0
            result += BulkData.GetCalculatedLocalDataSize(profile)
            result += Sections.GetCalculatedLocalDataSize(profile)

            If profile.Mesh.FStaticMeshLODModel.Version >= 3 Then

                result += VertexStream.GetCalculatedLocalDataSize(profile)

                If profile.Mesh.FStaticMeshLODModel.HasShadowVolumeStreamAfterVertexStream Then
                    result += ShadowVolumeStream.GetCalculatedLocalDataSize(profile)
                End If

                If profile.Mesh.FStaticMeshLODModel.HasMKNormalStream Then
                    result += MKNormalStream.GetCalculatedLocalDataSize(profile)
                End If

                result += UVStream.GetCalculatedLocalDataSize(profile)

                If profile.Mesh.FStaticMeshLODModel.HasColorStream Then
                    result += ColorStream.GetCalculatedLocalDataSize(profile)
                End If

                If profile.Mesh.FStaticMeshLODModel.HasFTRMeshUnkStream Then
                    result += Me.FTRMeshUnkStream.GetCalculatedLocalDataSize(profile)
                End If

                If profile.Mesh.FStaticMeshLODModel.HasShadowVolumeStream Then
                    result += ShadowVolumeStream.GetCalculatedLocalDataSize(profile)
                End If

                result += 4
            End If

            If profile.Mesh.FStaticMeshLODModel.HasInt32BeforeIndices Then
                result += 4
            End If

            result += Indices.GetCalculatedLocalDataSize(profile)

            If profile.Mesh.FStaticMeshLODModel.HasIndices2 Then
                result += Indices2.GetCalculatedLocalDataSize(profile)
            End If

            ' Each after-indices Int32 adds 4 bytes, so a count of 3 adds 12.
            result += profile.Mesh.FStaticMeshLODModel.AfterIndicesInt32Count * 4

            If profile.Mesh.FStaticMeshLODModel.HasEdges Then
                result += Edges.GetCalculatedLocalDataSize(profile)

                result += fEC.GetCalculatedLocalDataSize(profile)
            End If

            If profile.Mesh.FStaticMeshLODModel.HasUnk128Int32BulkArray Then
                result += Unk128.GetCalculatedLocalDataSize(profile)
            End If

            If profile.Mesh.FStaticMeshLODModel.HasInt32BeforeIndices3 Then
                result += 4
            End If

            If profile.Mesh.FStaticMeshLODModel.HasIndices3 Then
                result += Indices3.GetCalculatedLocalDataSize(profile)
            End If

            ' Trailing raw bytes count one each, matching the byte array written at the end of
            ' WriteData.
            result += profile.Mesh.FStaticMeshLODModel.AfterIndices3UnknownByteCount

            Return result
        End Function
    End Class

End Namespace
