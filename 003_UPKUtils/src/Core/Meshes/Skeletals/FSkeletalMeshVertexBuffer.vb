' Reads, writes and sizes a skeletal mesh vertex buffer whose header fields each appear only when
' the package profile says so, and converts that stored form to and from neutral geometry data.
' ReadData settles a VertexType from profile settings and header values, and that type picks the
' one vertex array that gets filled; WriteData and GetCalculatedLocalDataSize walk the same fields
' in the same order and switch on the same type. The export methods read positions, normals, UVs,
' tangent frames and colors back out through Verts. LoadGeometry goes the other way: it recomputes
' the origin and extension bounds first, then rebuilds the active array. VertexType, UVSetCount,
' MeshOrigin, MeshExtension and the existing vertex arrays are shared state set by ReadData, so
' ReadData must run before any other member is used.
Imports UPK.Utils.Core.Meshes
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.PackageProfiles
Imports UPK.Utils.Meshes

Namespace Core.Meshes.Skeletals
Public Class FSkeletalMeshVertexBuffer
    Inherits FileDataBase

    ''' <summary>
    ''' Raw header value, written back unchanged by WriteData; the working count used for reading
    ''' and building vertices is UVSetCount, which LoadGeometry does not sync back into this field.
    ''' </summary>
    Public Property NumUVSets As Int32
    ''' <summary>
    ''' Stored as Int32 but tested as a Boolean, so any nonzero value means full precision; ReadData
    ''' sets it to 1 when the profile has no such field.
    ''' </summary>
    Public Property bUseFullPrecisionUVs As Int32
    ''' <summary>
    ''' Only affects the chosen vertex type when the profile reports CanUsePackedPosition.
    ''' </summary>
    Public Property bUsePackedPosition As Int32

    ''' <summary>
    ''' Bounds used by the quantized vertex types to encode and decode positions through GetPos;
    ''' they stay Nothing unless the profile has these fields.
    ''' </summary>
    Public Property MeshExtension As FVector
    Public Property MeshOrigin As FVector

    ''' <summary>
    ''' ReadData creates only the array matching VertexType, so all the others remain Nothing.
    ''' </summary>
    Public Property VertsSoft As TBulkArray(Of FSoftVertex)
    Public Property VertsHalf As TBulkArray(Of FGPUVertHalf)
    Public Property VertsFloat As TBulkArray(Of FGPUVertFloat)
    Public Property VertsHalfPacked As TBulkArray(Of FGPUVertPackedHalf)
    Public Property VertsFloatPacked As TBulkArray(Of FGPUVertPackedFloat)
    Public Property VertsHalfPos32 As TBulkArray(Of FGPUVertBat4_HalfUV_Pos32)
    Public Property VertsHalfPos48 As TBulkArray(Of FGPUVertBat4_HalfUV_Pos48)

    ''' <summary>
    ''' Trailing data kept only so it can be written back and sized exactly as it was read.
    ''' </summary>
    Public Property UnknownFVectorArray As TArray(Of FVector)
    Public Property UnknownInt32AfterFVectorArray As Int32

    ''' <summary>
    ''' Raw value read only when full-precision UVs are off: 2 selects HalfPos64, 3 selects
    ''' HalfPos32, and any other value selects Half.
    ''' </summary>
    Public Property BatmanVertexType As Int32
    Public Property VertexType As VertexType


    ''' <summary>
    ''' Only Float vertices report float normals; PackedFloat is not listed, so it falls to Case
    ''' Else and throws here, in UVType and in Verts.
    ''' </summary>
    Public ReadOnly Property NormalType As NormalType
        Get
            Select Case VertexType
                Case Core.Meshes.VertexType.Float
                    Return Meshes.NormalType.Float
                Case Core.Meshes.VertexType.Half
                    Return Meshes.NormalType.Packed
                Case Core.Meshes.VertexType.HalfPos32
                    Return Meshes.NormalType.Packed
                Case Core.Meshes.VertexType.HalfPos64
                    Return Meshes.NormalType.Packed
                Case Core.Meshes.VertexType.Soft
                    Return Meshes.NormalType.Packed
                Case Core.Meshes.VertexType.PackedHalf
                    Return Meshes.NormalType.Packed
                Case Else
                    Throw New NotSupportedException($"Vertex type {VertexType} not supported")
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Soft vertices report float UVs even though their normals are reported as packed.
    ''' </summary>
    Public ReadOnly Property UVType As UVType
        Get
            Select Case VertexType
                Case Core.Meshes.VertexType.Float
                    Return Meshes.UVType.Float
                Case Core.Meshes.VertexType.Half
                    Return Meshes.UVType.Half
                Case Core.Meshes.VertexType.HalfPos32
                    Return Meshes.UVType.Half
                Case Core.Meshes.VertexType.HalfPos64
                    Return Meshes.UVType.Half
                Case Core.Meshes.VertexType.Soft
                    Return Meshes.UVType.Float
                Case Core.Meshes.VertexType.PackedHalf
                    Return Meshes.UVType.Half
                Case Else
                    Throw New NotSupportedException($"Vertex type {VertexType} not supported")
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Each read builds a new array copy, so callers that enumerate it several times, as
    ''' GetGeometryData does, repeat the copy every time.
    ''' </summary>
    Public ReadOnly Property Verts As IEnumerable(Of IVertex)
        Get
            Select Case VertexType
                Case Core.Meshes.VertexType.Float
                    Return VertsFloat.Items.ToArray()
                Case Core.Meshes.VertexType.Half
                    Return VertsHalf.Items.ToArray()
                Case Core.Meshes.VertexType.HalfPos32
                    Return VertsHalfPos32.Items.ToArray()
                Case Core.Meshes.VertexType.HalfPos64
                    Return VertsHalfPos48.Items.ToArray()
                Case Core.Meshes.VertexType.Soft
                    Return VertsSoft.Items.ToArray()
                Case Core.Meshes.VertexType.PackedHalf
                    Return VertsHalfPacked.Items.ToArray()
                Case Else
                    Throw New NotSupportedException($"Vertex type {VertexType} not supported")
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Only Soft vertices are checked, and only the first one; every other vertex type yields 0
    ''' color sets.
    ''' </summary>
    Public ReadOnly Property VertexColorSetCount As Integer
        Get
            If Me.VertsSoft IsNot Nothing AndAlso Me.VertsSoft.Count > 0 AndAlso Me.VertsSoft.Items.First().Color IsNot Nothing Then Return 1
            Return 0
        End Get
    End Property

    ''' <summary>
    ''' Probes the first vertex to decide whether each channel exists, so all vertices are assumed
    ''' to share its layout; with no vertices an empty GeometryData is returned.
    ''' </summary>
    Public Function GetGeometryData() As IGeometryData
        Dim result As New GeometryData()
        If Verts.Any() Then
            Dim firstVert = Verts.First()
            ' Positions are decoded against MeshOrigin and MeshExtension, which matters for the
            ' quantized vertex types.
            If firstVert.GetPos(MeshOrigin, MeshExtension) IsNot Nothing Then
                result.Vertices = Verts.Select(Function(x) x.GetPos(MeshOrigin, MeshExtension)).ToArray
            End If
            If firstVert.Normal IsNot Nothing Then
                result.Normals = Verts.Select(Function(x) x.Normal.ToVector).ToArray
            End If
            ' One UV array per set index; with UVSetCount 2, SetUV is called for set 0 and set 1.
            ' ToArray runs inside the loop, so each lambda sees its own iUVSet.
            If UVSetCount > 0 Then
                For iUVSet As Integer = 0 To UVSetCount - 1
                    result.SetUV(iUVSet, Verts.Select(Function(x) x.GetUV(iUVSet)).ToArray())
                Next
            End If
        End If

        Return result
    End Function

    ''' <summary>
    ''' Normals are not part of this result because GetGeometryData already exports them; tangents
    ''' and binormals are produced only when the first vertex has both a normal and a tangent.
    ''' </summary>
    Public Function GetExtendedGeometryData() As IExtendedGeometryData
        Dim result As New ExtendedGeometryData()

        Dim firstVert = Verts.FirstOrDefault()
        If firstVert IsNot Nothing Then
            If firstVert.Normal IsNot Nothing AndAlso firstVert.Tangent IsNot Nothing Then
                ' Each vertex's normal, binormal and tangent pass through FBXTangentSpace, and the
                ' exported binormals and tangents are taken from that result rather than copied
                ' straight from the vertex.
                Dim tangSpaes = Verts.Select(Function(x) New FBXTangentSpace(x.Normal, x.Binormal, x.Tangent)).ToArray()
                result.Binormals = tangSpaes.Select(Function(x) x.Binormal).ToArray
                result.Tangents = tangSpaes.Select(Function(x) x.Tangent).ToArray
            End If
            If firstVert.GetColor IsNot Nothing Then
                result.VertexColors = Verts.Select(Function(x) x.GetColor).ToArray()
            End If
        End If


        Return result
    End Function


    ''' <summary>
    ''' Replaces the active vertex array with vertices built from value; vertexWeights must line up
    ''' with value.Vertices by position, and the array for the current VertexType must already
    ''' exist.
    ''' </summary>
    Public Sub LoadGeometry(value As IExtendedGeometryData, vertexWeights As IEnumerable(Of ChunkIndexedWeights), profile As IPackageProfile)
        ' The bounds must be updated before the vertices are built, because the packed and
        ' quantized constructors below read Me.MeshOrigin and Me.MeshExtension to encode
        ' positions.
        If profile.Mesh.FSkeletalMeshVertexBuffer.HasMeshExtension OrElse profile.Mesh.FSkeletalMeshVertexBuffer.HasMeshOrigin Then
            Select Case VertexType
                ' Centered encoding: with x ranging from -10 to 30, the extension is (40 / 2) = 20
                ' after RoundCeiling and the origin is 10.
                Case Core.Meshes.VertexType.PackedHalf, Core.Meshes.VertexType.HalfPos64
                    Dim min As FVector = FVector.Min(value.Vertices)
                    Dim max As FVector = FVector.Max(value.Vertices)
                    If profile.Mesh.FSkeletalMeshVertexBuffer.HasMeshExtension Then MeshExtension = ((max - min) / 2).RoundCeiling()
                    If profile.Mesh.FSkeletalMeshVertexBuffer.HasMeshOrigin Then MeshOrigin = (min + max) / 2
                ' Corner-based encoding: with the same range, the extension is the full 40 and the
                ' origin is the minimum, -10.
                Case Core.Meshes.VertexType.HalfPos32
                    Dim min As FVector = FVector.Min(value.Vertices)
                    Dim max As FVector = FVector.Max(value.Vertices)
                    If profile.Mesh.FSkeletalMeshVertexBuffer.HasMeshExtension Then MeshExtension = (max - min).RoundCeiling()
                    If profile.Mesh.FSkeletalMeshVertexBuffer.HasMeshOrigin Then MeshOrigin = min
            End Select
        End If

        ' Takes the tangent W of the first existing vertex (Nothing when there is none), so it
        ' must be read before the array is replaced below.
        Dim tangentSpaceFactory As New UE3TangentSpaceFactory(value, Verts.FirstOrDefault()?.Tangent?.ToVector4?.W)

        Select Case VertexType
            Case Core.Meshes.VertexType.Float
                VertsFloat.ReplaceItems(CreateVertices(value, vertexWeights, profile, Function(index, data, p) New FGPUVertFloat(index, data, tangentSpaceFactory, Me.UVSetCount, p)), profile)
            Case Core.Meshes.VertexType.Half
                VertsHalf.ReplaceItems(CreateVertices(value, vertexWeights, profile, Function(index, data, p) New FGPUVertHalf(index, data, tangentSpaceFactory, Me.UVSetCount, p)), profile)
            Case Core.Meshes.VertexType.HalfPos32
                VertsHalfPos32.ReplaceItems(CreateVertices(value, vertexWeights, profile, Function(index, data, p) New FGPUVertBat4_HalfUV_Pos32(index, data, tangentSpaceFactory, Me.UVSetCount, p, Me.MeshOrigin, Me.MeshExtension)), profile)
            Case Core.Meshes.VertexType.HalfPos64
                ' The first existing vertex serves as a template for every new one; First throws
                ' when the array is empty.
                Dim templateVert = VertsHalfPos48.Items.First()
                VertsHalfPos48.ReplaceItems(CreateVertices(value, vertexWeights, profile, Function(index, data, p) New FGPUVertBat4_HalfUV_Pos48(index, data, tangentSpaceFactory, Me.UVSetCount, p, Me.MeshOrigin, Me.MeshExtension, templateVert)), profile)
            Case Core.Meshes.VertexType.Soft
                VertsSoft.ReplaceItems(CreateVertices(value, vertexWeights, profile, Function(index, data, p) New FSoftVertex(index, data, tangentSpaceFactory, p)), profile)
            Case Core.Meshes.VertexType.PackedHalf
                VertsHalfPacked.ReplaceItems(CreateVertices(value, vertexWeights, profile, Function(index, data, p) New FGPUVertPackedHalf(index, data, tangentSpaceFactory, Me.UVSetCount, p, Me.MeshOrigin, Me.MeshExtension)), profile)
            Case Else
                Throw New NotSupportedException($"Vertex type {VertexType} not supported")
        End Select
    End Sub

    ''' <summary>
    ''' Builds one vertex per geometry position through the supplied factory, then attaches the bone
    ''' data separately, since the factory only receives the index, the geometry and the profile.
    ''' </summary>
    Private Function CreateVertices(Of TVertex As IVertex)(data As IExtendedGeometryData, vertexWeights As IEnumerable(Of ChunkIndexedWeights), profile As IPackageProfile,
                                                            createVertex As Func(Of Int32, IExtendedGeometryData, IPackageProfile, TVertex)) As IEnumerable(Of TVertex)

        Dim verts As New List(Of TVertex)()
        For iVertex As Integer = 0 To data.Vertices.Count - 1
            Dim vbVertex = vertexWeights(iVertex)
            ' Weight entries must be in vertex order; any entry whose VertexIndex differs from its
            ' position stops the whole rebuild.
            If vbVertex.VertexIndex <> iVertex Then Throw New InvalidOperationException($"Incorrect vertex weight {vbVertex.VertexIndex}. Expected {iVertex}")

            ' Bone chunk indices and weights are both taken with the arguments 0 and 3, so the two
            ' sequences match up entry by entry when passed to SetBoneWeights.
            Dim boneChunkIndices = vbVertex.GetBoneChunkIndices(0, 3)
            Dim boneWeights = vbVertex.GetBoneWeights(0, 3)
            Dim vert As TVertex = createVertex(vbVertex.VertexIndex, data, profile)
            vert.SetBoneWeights(boneChunkIndices, boneWeights)
            verts.Add(vert)
        Next

        Return verts
    End Function

    ''' <summary>
    ''' Working UV set count: it starts from the profile default, is replaced by NumUVSets when that
    ''' field is present, and is handed to every GPU vertex before it reads.
    ''' </summary>
    Public Property UVSetCount As Integer

    ''' <summary>
    ''' The field order here must match WriteData and GetCalculatedLocalDataSize exactly, or the
    ''' round trip and the size check go out of step.
    ''' </summary>
    Protected Overrides Sub ReadData(reader As IUBinaryReader, profile As IPackageProfile)
        If Not profile.Mesh.FSkeletalMeshVertexBuffer.IsSupported Then
            Throw New NotSupportedException(profile.Mesh.FSkeletalMeshVertexBuffer.UnsupportedProfileMessage)
        End If
        UVSetCount = profile.Mesh.FSkeletalMeshVertexBuffer.DefaultNumUVSets
        If profile.Mesh.FSkeletalMeshVertexBuffer.HasNumUVSets Then
            NumUVSets = reader.ReadInt32()
            UVSetCount = NumUVSets
        End If
        If profile.Mesh.FSkeletalMeshVertexBuffer.HasbUseFullPrecisionUVs Then
            bUseFullPrecisionUVs = reader.ReadInt32()
        Else
            bUseFullPrecisionUVs = 1
        End If
        If profile.Mesh.FSkeletalMeshVertexBuffer.HasbUsePackedPosition Then bUsePackedPosition = reader.ReadInt32()
        If profile.Mesh.FSkeletalMeshVertexBuffer.HasMeshExtension Then
            MeshExtension = New FVector()
            MeshExtension.Read(reader, profile)
        End If
        If profile.Mesh.FSkeletalMeshVertexBuffer.HasMeshOrigin Then
            MeshOrigin = New FVector()
            MeshOrigin.Read(reader, profile)
        End If
        If profile.Mesh.FSkeletalMeshVertexBuffer.HasBatmanVertexType Then
            BatmanVertexType = reader.ReadInt32()
            ' Full precision takes priority over BatmanVertexType, which is then kept only for
            ' writing back.
            If bUseFullPrecisionUVs Then
                VertexType = VertexType.Float
            Else
                Select Case BatmanVertexType
                    Case 2
                        VertexType = VertexType.HalfPos64
                    Case 3
                        VertexType = VertexType.HalfPos32
                    Case Else
                        VertexType = VertexType.Half
                End Select
            End If
        Else
            'Check what type of vertex is used... hope the order is correct checking it like this.
            If profile.Mesh.FSkeletalMeshVertexBuffer.DefaultVertexType = Core.Meshes.VertexType.Undefined Then
                ' Stays 0 unless the profile allows packed positions. For example, with UVs not
                ' full precision and bUsePackedPosition 1, the result is PackedHalf when the
                ' profile allows it and Half when it does not.
                Dim iUsePackedPosition As Integer = 0
                If profile.Mesh.FSkeletalMeshVertexBuffer.CanUsePackedPosition Then
                    iUsePackedPosition = bUsePackedPosition
                End If

                If bUseFullPrecisionUVs Then
                    If iUsePackedPosition Then
                        VertexType = VertexType.PackedFloat
                    Else
                        VertexType = VertexType.Float
                    End If
                Else
                    If iUsePackedPosition Then
                        VertexType = VertexType.PackedHalf
                    Else
                        VertexType = VertexType.Half
                    End If
                End If
            Else
                ' A profile default overrides both flags; in this method it is the only way the
                ' Soft type can be chosen.
                VertexType = profile.Mesh.FSkeletalMeshVertexBuffer.DefaultVertexType
            End If
        End If


        ' Soft vertices read on their own, while every GPU vertex type goes through ReadVerts so
        ' each vertex knows the UV set count.
        Select Case VertexType
            Case Core.Meshes.VertexType.Soft
                VertsSoft = New TBulkArray(Of FSoftVertex)()
                VertsSoft.Read(reader, profile)
            Case Core.Meshes.VertexType.PackedFloat
                VertsFloatPacked = New TBulkArray(Of FGPUVertPackedFloat)()
                ReadVerts(VertsFloatPacked, UVSetCount, reader, profile)
            Case Core.Meshes.VertexType.Float
                VertsFloat = New TBulkArray(Of FGPUVertFloat)()
                ReadVerts(VertsFloat, UVSetCount, reader, profile)
            Case Core.Meshes.VertexType.PackedHalf
                VertsHalfPacked = New TBulkArray(Of FGPUVertPackedHalf)()
                ReadVerts(VertsHalfPacked, UVSetCount, reader, profile)
            Case Core.Meshes.VertexType.Half
                VertsHalf = New TBulkArray(Of FGPUVertHalf)()
                ReadVerts(VertsHalf, UVSetCount, reader, profile)
            Case Core.Meshes.VertexType.HalfPos32
                VertsHalfPos32 = New TBulkArray(Of FGPUVertBat4_HalfUV_Pos32)()
                ReadVerts(VertsHalfPos32, UVSetCount, reader, profile)
            Case Core.Meshes.VertexType.HalfPos64
                VertsHalfPos48 = New TBulkArray(Of FGPUVertBat4_HalfUV_Pos48)()
                ReadVerts(VertsHalfPos48, UVSetCount, reader, profile)
            Case Else
                Throw New NotSupportedException($"Vertex type {VertexType} not supported")
        End Select


        ' Optional trailing fields, read last so they follow the vertex data in the stream.
        If profile.Mesh.FSkeletalMeshVertexBuffer.HasUnknownFVectorArray Then
            UnknownFVectorArray = New TArray(Of FVector)
            UnknownFVectorArray.Read(reader, profile)
        End If
        If profile.Mesh.FSkeletalMeshVertexBuffer.HasInt32AfterUnknownFVectorArray Then UnknownInt32AfterFVectorArray = reader.ReadInt32()

    End Sub

    ''' <summary>
    ''' Each item gets the UV set count before its own Read runs, so every vertex reads the same
    ''' number of UV sets.
    ''' </summary>
    Private Sub ReadVerts(Of TVert As {FGPUVertBase, New})(Verts As TBulkArray(Of TVert), GNumGPUUVSets As Integer, reader As IUBinaryReader, profile As IPackageProfile)
        Verts.Read(reader, profile, Sub(item, r, p)
                                        item.UVSetCount = GNumGPUUVSets
                                        item.Read(r, p)
                                    End Sub)
    End Sub


    ''' <summary>
    ''' Writes NumUVSets as read rather than UVSetCount; the header vectors must be non-Nothing
    ''' whenever the profile includes them.
    ''' </summary>
    Protected Overrides Sub WriteData(writer As IUBinaryWriter, profile As IPackageProfile)
        If Not profile.Mesh.FSkeletalMeshVertexBuffer.IsSupported Then
            Throw New NotSupportedException(profile.Mesh.FSkeletalMeshVertexBuffer.UnsupportedProfileMessage)
        End If
        If profile.Mesh.FSkeletalMeshVertexBuffer.HasNumUVSets Then writer.WriteInt32(NumUVSets)
        If profile.Mesh.FSkeletalMeshVertexBuffer.HasbUseFullPrecisionUVs Then writer.WriteInt32(bUseFullPrecisionUVs)
        If profile.Mesh.FSkeletalMeshVertexBuffer.HasbUsePackedPosition Then writer.WriteInt32(bUsePackedPosition)
        If profile.Mesh.FSkeletalMeshVertexBuffer.HasMeshExtension Then MeshExtension.Write(writer, profile)
        If profile.Mesh.FSkeletalMeshVertexBuffer.HasMeshOrigin Then MeshOrigin.Write(writer, profile)
        If profile.Mesh.FSkeletalMeshVertexBuffer.HasBatmanVertexType Then writer.WriteInt32(BatmanVertexType)

        ' Uses the backing field of VertexType, so the array written is the one ReadData filled or
        ' LoadGeometry replaced.
        Select Case _VertexType
            Case Core.Meshes.VertexType.Soft
                VertsSoft.Write(writer, profile)
            Case Core.Meshes.VertexType.PackedFloat
                VertsFloatPacked.Write(writer, profile)
            Case Core.Meshes.VertexType.Float
                VertsFloat.Write(writer, profile)
            Case Core.Meshes.VertexType.PackedHalf
                VertsHalfPacked.Write(writer, profile)
            Case Core.Meshes.VertexType.Half
                VertsHalf.Write(writer, profile)
            Case Core.Meshes.VertexType.HalfPos32
                VertsHalfPos32.Write(writer, profile)
            Case Core.Meshes.VertexType.HalfPos64
                VertsHalfPos48.Write(writer, profile)
            Case Else
                Throw New NotSupportedException($"Vertex type {_VertexType} not supported")
        End Select


        If profile.Mesh.FSkeletalMeshVertexBuffer.HasUnknownFVectorArray Then UnknownFVectorArray.Write(writer, profile)
        If profile.Mesh.FSkeletalMeshVertexBuffer.HasInt32AfterUnknownFVectorArray Then writer.WriteInt32(UnknownInt32AfterFVectorArray)

    End Sub

    ''' <summary>
    ''' Mirrors WriteData field by field, with 4 bytes per Int32; a profile with NumUVSets,
    ''' bUseFullPrecisionUVs and BatmanVertexType adds 12 bytes before the vectors and the vertices.
    ''' </summary>
    Public Overrides Function GetCalculatedLocalDataSize(profile As IPackageProfile) As Long
        Dim size As Long = 0
        If profile.Mesh.FSkeletalMeshVertexBuffer.HasNumUVSets Then size += 4
        If profile.Mesh.FSkeletalMeshVertexBuffer.HasbUseFullPrecisionUVs Then size += 4
        If profile.Mesh.FSkeletalMeshVertexBuffer.HasbUsePackedPosition Then size += 4
        If profile.Mesh.FSkeletalMeshVertexBuffer.HasMeshExtension Then size += MeshExtension.GetCalculatedLocalDataSize(profile)
        If profile.Mesh.FSkeletalMeshVertexBuffer.HasMeshOrigin Then size += MeshOrigin.GetCalculatedLocalDataSize(profile)
        If profile.Mesh.FSkeletalMeshVertexBuffer.HasBatmanVertexType Then size += 4


        Select Case _VertexType
            Case Core.Meshes.VertexType.Soft
                size += VertsSoft.GetCalculatedLocalDataSize(profile)
            Case Core.Meshes.VertexType.PackedFloat
                size += VertsFloatPacked.GetCalculatedLocalDataSize(profile)
            Case Core.Meshes.VertexType.Float
                size += VertsFloat.GetCalculatedLocalDataSize(profile)
            Case Core.Meshes.VertexType.PackedHalf
                size += VertsHalfPacked.GetCalculatedLocalDataSize(profile)
            Case Core.Meshes.VertexType.Half
                size += VertsHalf.GetCalculatedLocalDataSize(profile)
            Case Core.Meshes.VertexType.HalfPos32
                size += VertsHalfPos32.GetCalculatedLocalDataSize(profile)
            Case Core.Meshes.VertexType.HalfPos64
                size += VertsHalfPos48.GetCalculatedLocalDataSize(profile)
            Case Else
                Throw New NotSupportedException($"Vertex type {_VertexType} not supported")
        End Select

        ' The trailing fields are counted only when the profile includes them, just as WriteData
        ' writes them.
        If profile.Mesh.FSkeletalMeshVertexBuffer.HasUnknownFVectorArray Then size += UnknownFVectorArray.GetCalculatedLocalDataSize(profile)
        If profile.Mesh.FSkeletalMeshVertexBuffer.HasInt32AfterUnknownFVectorArray Then size += 4

        Return size
    End Function

End Class
End Namespace
