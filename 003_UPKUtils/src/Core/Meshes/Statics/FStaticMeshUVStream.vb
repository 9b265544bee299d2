' Reads, writes and sizes a static mesh's per-vertex UV stream, and converts its items to and from
' geometry data. The profile decides which header fields are present. ReadData reads the header
' integers, derives the HasStaticFloatUVs and HasPosAndNormals flags, and hands them with
' UVSetCount to each item before that item reads itself. WriteData and GetCalculatedLocalDataSize
' test the same profile switches in the same order, so the three must change together.
' LoadGeometry rebuilds the items from imported geometry, while both export methods look only at
' the first item to decide which arrays to fill.
Option Strict On

Imports System.Runtime.CompilerServices
Imports UPK.Utils.IO
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.Meshes
Imports UPK.Utils.PackageProfiles

Namespace Core.Meshes.Statics
''' <summary>
''' Represents unreal engine's FStaticMeshUVStream.
''' </summary>
Public Class FStaticMeshUVStream : Inherits FileDataBase

    ''' <summary>
    ''' Number of UV channels in each item; it is passed to every item when reading and is the loop
    ''' bound when exporting UVs.
    ''' </summary>
    Public Property UVSetCount As Integer

    ''' <summary>
    ''' Read and written as stored; LoadGeometry does not recompute it.
    ''' </summary>
    Public Property ItemSize As Integer

    ''' <summary>
    ''' Read from the header, and overwritten by LoadGeometry with the imported vertex count.
    ''' </summary>
    Public Property NumVerts As Integer

    ''' <summary>
    ''' Present in the data only when the profile's HasUseFullPrecisionUVs is set; a nonzero value
    ''' selects float UVs over half-precision UVs.
    ''' </summary>
    Public Property UseFullPrecisionUVs As Integer

    ''' <summary>
    ''' Present only when the profile's HasHasNormalsInt32 is set; a nonzero value marks items as
    ''' carrying positions and normals.
    ''' </summary>
    Public Property HasNormals As Integer

    Public Property UnknownIntAfterHasNormals As Integer

    Public Property UVs As TBulkArray(Of FStaticMeshUVItem)

    ''' <summary>
    ''' Gets or sets a boolean value that represents if the mesh this stream belongs to has StaticFloatUVs.
    ''' </summary>
    Public Property HasStaticFloatUVs As Boolean

    ''' <summary>
    ''' Gets or sets a boolean value that represents if the mesh this stream belongs to has static positions and normals.
    ''' </summary>
    Public Property HasPosAndNormals As Boolean

    ''' <summary>
    ''' Gets the amount of vertex colors present.
    ''' </summary>
    Public ReadOnly Property VertexColorCount As Integer
        Get
            ' Only the first item is checked, so the result is 0, 1 or 2; for example, a first
            ' item with Color but no Color2 gives 1.
            Dim count As Integer = 0

            If UVs IsNot Nothing AndAlso UVs.Count > 0 Then
                If UVs.Items.First().Color IsNot Nothing Then
                    count += 1
                End If

                If UVs.Items.First().Color2 IsNot Nothing Then
                    count += 1
                End If
            End If

            Return count
        End Get
    End Property

    ''' <summary>
    ''' Loads geometry into this instance.
    ''' </summary>
    ''' <param name="value">A <see cref="IExtendedGeometryData"></see></param>
    ''' <param name="profile">A <see cref="IPackageProfile"></see>profile.</param>
    Public Sub LoadGeometry(ByVal value As IExtendedGeometryData, ByVal profile As IPackageProfile)
        ' An empty stream is left as it is, because the first existing item is the template for
        ' the new items' layout.
        If UVs.Items.Any Then
            Me.NumVerts = value.Vertices.Count

            Dim item As FStaticMeshUVItem = UVs.Items.FirstOrDefault
            If item IsNot Nothing Then
                ' The template's tangent W component goes to the factory; if the template has no
                ' tangent, the null-conditional chain passes Nothing.
                Dim source As New UE3TangentSpaceFactory(value, item.Tangent?.ToVector4()?.W)

                Dim list As New List(Of FStaticMeshUVItem)
                For i As Integer = 0 To value.Vertices.Count - 1
                    ' Each new item is built from its vertex index, the geometry, the shared
                    ' tangent source and the template item.
                    Dim uvItem As New FStaticMeshUVItem(i, value, source, item)
                    list.Add(uvItem)
                Next

                UVs.ReplaceItems(list, profile)
            End If

        End If
    End Sub


    ''' <summary>
    ''' Gets the geometry data of this stream.
    ''' </summary>
    Public Function GetGeometryData() As IGeometryData
        Dim r As New GeometryData
        ' Which arrays get filled is decided from the first item alone.
        Dim first = UVs.Items.FirstOrDefault
        If first IsNot Nothing Then
            If first.Pos IsNot Nothing Then
                r.Vertices = UVs.Items.Select(Function(x) x.Pos).ToArray()
            End If

            If first.Normal IsNot Nothing Then
                r.Normals = UVs.Items.Select(Function(x) x.Normal.ToVector).ToArray()
            End If

            ' Float UVs are copied directly, while half-precision UVs are converted;
            ' ElementAtOrDefault gives a default value when an item holds fewer sets than
            ' UVSetCount.
            If first.HasUVFloat Then
                For i As Integer = 0 To UVSetCount - 1
                    ' The lambda captures a copy made for each pass rather than the loop variable.
                    Dim i1 = i
                    r.SetUV(i1, UVs.Items.Select(Function(x) x.UVs.ElementAtOrDefault(i1)).ToArray)
                Next
            Else
                For i As Integer = 0 To UVSetCount - 1
                    Dim i1 = i
                    r.SetUV(i1, UVs.Items.Select(Function(x) x.UVHalves.ElementAtOrDefault(i1).ToFMeshUVFloat).ToArray())
                Next
            End If
        End If

        Return r
    End Function

    Public Function GetExtendedGeometryData() As IExtendedGeometryData
        Dim r As New ExtendedGeometryData
        Dim first = UVs.Items.FirstOrDefault
        If first IsNot Nothing Then
            If first.Normal IsNot Nothing AndAlso first.Tangent IsNot Nothing Then
                ' A tangent space is built per item from its normal, binormal and tangent, and its
                ' parts are split into separate arrays.
                Dim tangentspace = UVs.Items.Select(Function(x) New FBXTangentSpace(x.Normal, x.Binormal, x.Tangent)).ToArray()
                r.Tangents = tangentspace.Select(Function(x) x.Tangent).ToArray
                r.Binormals = tangentspace.Select(Function(x) x.Binormal).ToArray

            End If

            If first.Color IsNot Nothing Then
                r.VertexColors = UVs.Items.Select(Function(x) x.Color).ToArray()
            End If

            ' When both color sets exist, Color2 replaces the Color array, so the export holds the
            ' second set.
            If first.Color2 IsNot Nothing Then
                r.VertexColors = UVs.Items.Select(Function(x) x.Color2).ToArray
            End If
        End If

        Return r
    End Function

    ''' <inheritdoc/>
    Protected Overrides Sub ReadData(ByVal reader As IUBinaryReader, ByVal profile As IPackageProfile)
        ' An unsupported profile throws before anything is read.
        If Not profile.Mesh.FStaticMeshUVStream.IsSupported Then
            Throw New NotSupportedException(profile.Mesh.FStaticMeshUVStream.UnsupportedProfileMessage)
        End If

        Me.UVSetCount = reader.ReadInt32
        Me.ItemSize = reader.ReadInt32
        Me.NumVerts = reader.ReadInt32

        ' These defaults hold unless the optional integers below are present and override them.
        Me.HasStaticFloatUVs = profile.Mesh.FStaticMeshUVStream.DefaultUseFullPrecisionUVs
        Me.HasPosAndNormals = True
        If profile.Mesh.FStaticMeshUVStream.HasUseFullPrecisionUVs Then
            Me.UseFullPrecisionUVs = reader.ReadInt32
            HasStaticFloatUVs = (Me.UseFullPrecisionUVs <> 0)
        End If

        If profile.Mesh.FStaticMeshUVStream.HasHasNormalsInt32 Then
            Me.HasNormals = reader.ReadInt32
            HasPosAndNormals = (Me.HasNormals <> 0)
        End If

        ' Either force flag clears HasPosAndNormals whatever value the HasNormals integer had.
        If profile.Mesh.FStaticMeshUVItem.ForceDisableStaticNormals OrElse profile.Mesh.FStaticMeshUVItem.ForceEnableStaticNormals Then
            HasPosAndNormals = False
        End If

        If profile.Mesh.FStaticMeshUVStream.HasUnknownInt32AfterHasNormals Then
            Me.UnknownIntAfterHasNormals = reader.ReadInt32
        End If

        Me.UVs = New TBulkArray(Of FStaticMeshUVItem)
        ' The callback sets the layout flags on each item before it reads, because an item's byte
        ' layout depends on them.
        Me.UVs.Read(reader, profile, Sub(value, r, p)

                                         value.HasUVFloat = HasStaticFloatUVs
                                         value.HasPosAndNormals = HasPosAndNormals
                                         value.UVSetCount = UVSetCount
                                         value.Read(reader, profile)

                                     End Sub, Nothing)
    End Sub

    ''' <inheritdoc/>
    Protected Overrides Sub WriteData(ByVal writer As IUBinaryWriter, ByVal profile As IPackageProfile)
        If Not profile.Mesh.FStaticMeshUVStream.IsSupported Then
            Throw New NotSupportedException(profile.Mesh.FStaticMeshUVStream.UnsupportedProfileMessage)
        End If

        ' Fields are written in the same order and under the same conditions that ReadData reads
        ' them.
        writer.WriteInt32(Me.UVSetCount)
        writer.WriteInt32(Me.ItemSize)
        writer.WriteInt32(Me.NumVerts)

        If profile.Mesh.FStaticMeshUVStream.HasUseFullPrecisionUVs = True Then
            writer.WriteInt32(Me.UseFullPrecisionUVs)
        End If

        If profile.Mesh.FStaticMeshUVStream.HasHasNormalsInt32 Then
            writer.WriteInt32(Me.HasNormals)
        End If

        If profile.Mesh.FStaticMeshUVStream.HasUnknownInt32AfterHasNormals Then
            writer.WriteInt32(Me.UnknownIntAfterHasNormals)
        End If

        Me.UVs.Write(writer, profile)
    End Sub

    ''' <inheritdoc/>
    Public Overrides Function GetCalculatedLocalDataSize(ByVal profile As IPackageProfile) As Long
        ' The three mandatory Int32 fields take 12 bytes; with all three optional fields present
        ' the header is 24 bytes, plus the item array's size.
        Dim size As Long = 12
        If profile.Mesh.FStaticMeshUVStream.HasUseFullPrecisionUVs Then
            size += 4
        End If

        If profile.Mesh.FStaticMeshUVStream.HasHasNormalsInt32 Then
            size += 4
        End If

        If profile.Mesh.FStaticMeshUVStream.HasUnknownInt32AfterHasNormals Then
            size += 4
        End If

        size += Me.UVs.GetCalculatedLocalDataSize(profile)

        Return size


    End Function

End Class
End Namespace
