' Holds one static mesh vertex position stream in package form: a header whose layout depends on
' profile flags, a single position array in float, half or 64-bit fixed form, and an optional UV
' array. ReadData picks the vertex type from the header and fills the matching array. WriteData
' and GetCalculatedLocalDataSize walk the same fields in the same order and must agree byte for
' byte. LoadGeometry swaps new positions into whichever arrays already hold items, and
' GetGeometryData decodes them back; both use BioOrigin and BioExtension for the fixed form.
Imports UPK.Utils.IO
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.Meshes
Imports UPK.Utils.PackageProfiles

Namespace Core.Meshes.Statics
    Public Class FStaticMeshVertexStream
        Inherits FileDataBase

        ''' <summary>
        ''' Starts as Float, so a profile with neither a type byte nor the Bioshock header reads
        ''' plain FVector positions. Only ReadData changes it, and every write and size switch
        ''' branches on it.
        ''' </summary>
        Private _vertexType As VertexType = VertexType.Float
        ''' <summary>
        ''' This is the raw byte as read, and WriteData writes it back unchanged. It is never
        ''' derived from _vertexType.
        ''' </summary>
        Private _VertexTypeByte As Byte
        Private _BioIsPacked As Byte
        Private _BioVertexType As Byte
        Private _BioOrigin As FVector
        Private _BioExtension As FVector
        Private _VertexSize As Integer
        Private _NumVerts As Integer
        ''' <summary>
        ''' Present only when HasUnknownInt32AfterNumVerts is set. It is held so it can be written
        ''' back as read.
        ''' </summary>
        Private _Unk18 As Integer
        ''' <summary>
        ''' ReadData fills exactly one of these three arrays, the one chosen by _vertexType.
        ''' </summary>
        Private _Verts As TBulkArray(Of FVector)
        Private _PackedVerts As TBulkArray(Of FVectorHalf)
        Private _HalfPos64Verts As TBulkArray(Of FVectorIntervalFixed64)
        Private _MeshUVFloats As TArray(Of FMeshUVFloat)

        Public Property VertexTypeByte As Byte
            Get
                Return _VertexTypeByte
            End Get
            Set(value As Byte)
                _VertexTypeByte = value
            End Set
        End Property

        Public Property BioIsPacked As Byte
            Get
                Return _BioIsPacked
            End Get
            Set(value As Byte)
                _BioIsPacked = value
            End Set
        End Property

        Public Property BioVertexType As Byte
            Get
                Return _BioVertexType
            End Get
            Set(value As Byte)
                _BioVertexType = value
            End Set
        End Property

        Public Property BioOrigin As FVector
            Get
                Return _BioOrigin
            End Get
            Set(value As FVector)
                _BioOrigin = value
            End Set
        End Property

        Public Property BioExtension As FVector
            Get
                Return _BioExtension
            End Get
            Set(value As FVector)
                _BioExtension = value
            End Set
        End Property

        Public Property VertexSize As Integer
            Get
                Return _VertexSize
            End Get
            Set(value As Integer)
                _VertexSize = value
            End Set
        End Property

        Public Property NumVerts As Integer
            Get
                Return _NumVerts
            End Get
            Set(value As Integer)
                _NumVerts = value
            End Set
        End Property

        Public Property Unk18 As Integer
            Get
                Return _Unk18
            End Get
            Set(value As Integer)
                _Unk18 = value
            End Set
        End Property

        Public Property Verts As TBulkArray(Of FVector)
            Get
                Return _Verts
            End Get
            Set(value As TBulkArray(Of FVector))
                _Verts = value
            End Set
        End Property

        Public Property PackedVerts As TBulkArray(Of FVectorHalf)
            Get
                Return _PackedVerts
            End Get
            Set(value As TBulkArray(Of FVectorHalf))
                _PackedVerts = value
            End Set
        End Property

        Public Property HalfPos64Verts As TBulkArray(Of FVectorIntervalFixed64)
            Get
                Return _HalfPos64Verts
            End Get
            Set(value As TBulkArray(Of FVectorIntervalFixed64))
                _HalfPos64Verts = value
            End Set
        End Property

        Public Property MeshUVFloats As TArray(Of FMeshUVFloat)
            Get
                Return _MeshUVFloats
            End Get
            Set(value As TArray(Of FMeshUVFloat))
                _MeshUVFloats = value
            End Set
        End Property

        Public ReadOnly Property VertexType As VertexType
            Get
                Return _vertexType
            End Get
        End Property

        Public Sub LoadGeometry(value As IExtendedGeometryData, profile As IPackageProfile)
            ' When the Bioshock header and the HalfPos64 form are both in use, origin and
            ' extension are recomputed from the new bounds. Origin becomes the box centre and
            ' extension the half-size after RoundCeiling. Example: X from -3 to 5 gives half-size
            ' 4 and origin 1, so a vertex at 5 encodes as (5 - 1) / 4 * 32767 = 32767.
            If profile.Mesh.FStaticMeshVertexStream.HasBioshockVertexTypeByte AndAlso VertexType = VertexType.HalfPos64 AndAlso VertexType = VertexType.HalfPos64 Then
                Dim min = FVector.Min(value.Vertices)
                Dim maX = FVector.Max(value.Vertices)
                BioExtension = ((maX - min) / 2.0F).RoundCeiling()
                BioOrigin = (min + maX) / 2.0F
            End If

            ' NumVerts follows the new geometry, but VertexSize and the vertex type stay as read.
            NumVerts = value.Vertices.Count

            ' An array is replaced only if it already holds items, so new geometry keeps the
            ' loaded format and cannot switch the stream to another vertex form.
            If Verts IsNot Nothing AndAlso Verts.Count > 0 Then
                Verts.ReplaceItems(value.Vertices, profile)
            End If

            If PackedVerts IsNot Nothing AndAlso PackedVerts.Count > 0 Then
                PackedVerts.ReplaceItems(value.Vertices.Select(Function(x) x.ToVectorHalf()).ToArray(), profile)
            End If

            If HalfPos64Verts IsNot Nothing AndAlso HalfPos64Verts.Count > 0 Then
                ' The Count check above guarantees a first item exists. Its W is copied into every
                ' new vertex.
                Dim first = HalfPos64Verts.Items.First()
                Dim hp64Verts = New List(Of FVectorIntervalFixed64)()
                For i = 0 To value.Vertices.Count - 1
                    ' Encoding uses the BioOrigin and BioExtension set above, so it matches what
                    ' GetGeometryData will decode with.
                    Dim fi64 = New FVectorIntervalFixed64(value.Vertices(i), BioOrigin, BioExtension, first.W)
                    hp64Verts.Add(fi64)
                Next
                HalfPos64Verts.ReplaceItems(hp64Verts, profile)
            End If

            If MeshUVFloats IsNot Nothing AndAlso MeshUVFloats.Count > 0 Then
                MeshUVFloats.ReplaceItems(value.GetUVs(0), profile)
            End If
        End Sub

        ''' <summary>
        ''' Arrays are checked in the order Float, Half, HalfPos64, and any later non-empty array
        ''' overwrites Vertices. If none holds items, Vertices is never assigned here.
        ''' </summary>
        Public Function GetGeometryData() As IGeometryData
            Dim data = New GeometryData()

            If Verts IsNot Nothing AndAlso Verts.Count > 0 Then
                data.Vertices = Verts.Items()
            End If

            If PackedVerts IsNot Nothing AndAlso PackedVerts.Count > 0 Then
                data.Vertices = PackedVerts.Items.Select(Function(x) x.ToVector()).ToArray()
            End If

            If HalfPos64Verts IsNot Nothing AndAlso HalfPos64Verts.Count > 0 Then
                ' Decoding uses the current BioOrigin and BioExtension. Changing either without
                ' re-encoding the vertices shifts every decoded position.
                data.Vertices = HalfPos64Verts.Items.Select(Function(x) x.ToVector(BioOrigin, BioExtension)).ToArray()
            End If

            If MeshUVFloats IsNot Nothing AndAlso MeshUVFloats.Count > 0 Then
                data.SetUV(0, MeshUVFloats.Items())
            End If

            Return data
        End Function

        ''' <summary>
        ''' Reads in a fixed order: optional type byte, VertexSize, NumVerts, optional Unk18,
        ''' optional Bioshock header, the position array, then the optional UV array.
        ''' </summary>
        Protected Overrides Sub ReadData(reader As IUBinaryReader, profile As IPackageProfile)
            If Not profile.Mesh.FStaticMeshVertexStream.IsSupported Then
                Throw New NotSupportedException(profile.Mesh.FStaticMeshVertexStream.UnsupportedProfileMessage)
            End If

            ' Only bytes 0 and 4 are accepted. A Bioshock header read later overrides the type
            ' chosen here.
            If profile.Mesh.FStaticMeshVertexStream.HasVertexTypeByte Then
                VertexTypeByte = reader.ReadByte()
                Select Case VertexTypeByte
                    Case &H0
                        _vertexType = VertexType.Float
                    Case &H4
                        _vertexType = VertexType.Half
                    Case Else
                        Throw New NotSupportedException($"VertexType {VertexTypeByte} is not supported")
                End Select
            End If

            VertexSize = reader.ReadInt32(IODataType.Any)
            NumVerts = reader.ReadInt32(IODataType.Any)
            If profile.Mesh.FStaticMeshVertexStream.HasUnknownInt32AfterNumVerts Then
                Unk18 = reader.ReadInt32(IODataType.Any)
            End If

            ' The header maps as follows: unpacked gives Float, packed with a nonzero type byte
            ' gives HalfPos48, and packed with type byte 0 gives HalfPos64. HalfPos48 then reaches
            ' Case Else below and throws.
            If profile.Mesh.FStaticMeshVertexStream.HasBioshockVertexTypeByte Then
                BioIsPacked = reader.ReadByte()
                BioVertexType = reader.ReadByte()
                BioOrigin = New FVector()
                BioOrigin.Read(reader, profile)
                BioExtension = New FVector()
                BioExtension.Read(reader, profile)
                If BioIsPacked <> 0 Then
                    If BioVertexType <> 0 Then
                        _vertexType = VertexType.HalfPos48
                    Else
                        _vertexType = VertexType.HalfPos64
                    End If
                Else
                    _vertexType = VertexType.Float
                End If
            End If

            ' VertexSize must equal the element width: 12 for FVector, 6 for FVectorHalf, and 8
            ' for FVectorIntervalFixed64, whose size method returns 8.
            Select Case VertexType
                Case VertexType.Float
                    If VertexSize <> 12 Then
                        Throw New InvalidOperationException($"Invalid Vertex size value {VertexSize} for FVector")
                    End If
                    Verts = New TBulkArray(Of FVector)()
                    Verts.Read(reader, profile)
                Case VertexType.Half
                    If VertexSize <> 6 Then
                        Throw New InvalidOperationException($"Invalid Vertex size value {VertexSize} for FVectorHalf")
                    End If
                    PackedVerts = New TBulkArray(Of FVectorHalf)()
                    PackedVerts.Read(reader, profile)
                Case VertexType.HalfPos64
                    If VertexSize <> 8 Then
                        Throw New InvalidOperationException($"Invalid Vertex size value {VertexSize} for FVectorIntervalFixed64")
                    End If
                    HalfPos64Verts = New TBulkArray(Of FVectorIntervalFixed64)()
                    HalfPos64Verts.Read(reader, profile)
                Case Else
                    Throw New NotSupportedException($"VertexType {VertexType} is not supported")
            End Select

            ' The UV array is read only under this flag, and WriteData and
            ' GetCalculatedLocalDataSize test the same flag.
            If profile.Mesh.FStaticMeshVertexStream.HasMeshUVFloatArray Then
                MeshUVFloats = New TArray(Of FMeshUVFloat)()
                MeshUVFloats.Read(reader, profile)
            End If
        End Sub

        ''' <summary>
        ''' Mirrors ReadData field for field under the same profile flags. Header values are written
        ''' as stored and are not recomputed from the arrays.
        ''' </summary>
        Protected Overrides Sub WriteData(writer As IUBinaryWriter, profile As IPackageProfile)
            If Not profile.Mesh.FStaticMeshVertexStream.IsSupported Then
                Throw New NotSupportedException(profile.Mesh.FStaticMeshVertexStream.UnsupportedProfileMessage)
            End If

            If profile.Mesh.FStaticMeshVertexStream.HasVertexTypeByte Then
                writer.WriteByte(VertexTypeByte)
            End If

            writer.WriteInt32(VertexSize)
            writer.WriteInt32(NumVerts)
            If profile.Mesh.FStaticMeshVertexStream.HasUnknownInt32AfterNumVerts Then
                writer.WriteInt32(Unk18)
            End If

            If profile.Mesh.FStaticMeshVertexStream.HasBioshockVertexTypeByte Then
                writer.WriteByte(BioIsPacked)
                writer.WriteByte(BioVertexType)
                BioOrigin.Write(writer, profile)
                BioExtension.Write(writer, profile)
            End If

            ' Only the array matching VertexType is written, so that array must have been read or
            ' assigned first.
            Select Case VertexType
                Case VertexType.Float
                    Verts.Write(writer, profile)
                Case VertexType.Half
                    PackedVerts.Write(writer, profile)
                Case VertexType.HalfPos64
                    HalfPos64Verts.Write(writer, profile)
                Case Else
                    Throw New NotSupportedException($"VertexType {VertexType} is not supported")
            End Select

            If profile.Mesh.FStaticMeshVertexStream.HasMeshUVFloatArray Then
                ' Under this flag MeshUVFloats is written unconditionally, so it must already
                ' exist.
                MeshUVFloats.Write(writer, profile)
            End If
        End Sub

        ''' <summary>
        ''' Must total exactly the bytes WriteData emits. Example: a type byte, the unknown Int32
        ''' and a Float array with no UVs give 1 + 8 + 4 + the array size.
        ''' </summary>
        Public Overrides Function GetCalculatedLocalDataSize(profile As IPackageProfile) As Long
            Dim size As Long = 0
            If profile.Mesh.FStaticMeshVertexStream.HasVertexTypeByte Then
                size += 1
            End If
            ' VertexSize and NumVerts are always present, at four bytes each.
            size += 8
            If profile.Mesh.FStaticMeshVertexStream.HasUnknownInt32AfterNumVerts Then
                size += 4
            End If
            If profile.Mesh.FStaticMeshVertexStream.HasBioshockVertexTypeByte Then
                ' One byte each for BioIsPacked and BioVertexType, followed by the two vectors.
                size += 2
                size += BioOrigin.GetCalculatedLocalDataSize(profile)
                size += BioExtension.GetCalculatedLocalDataSize(profile)
            End If
            Select Case VertexType
                Case VertexType.Float
                    size += Verts.GetCalculatedLocalDataSize(profile)
                Case VertexType.Half
                    size += PackedVerts.GetCalculatedLocalDataSize(profile)
                Case VertexType.HalfPos64
                    size += HalfPos64Verts.GetCalculatedLocalDataSize(profile)
                Case Else
                    Throw New NotSupportedException($"VertexType {VertexType} is not supported")
            End Select
            If profile.Mesh.FStaticMeshVertexStream.HasMeshUVFloatArray Then
                size += MeshUVFloats.GetCalculatedLocalDataSize(profile)
            End If
            Return size
        End Function
    End Class
End Namespace
