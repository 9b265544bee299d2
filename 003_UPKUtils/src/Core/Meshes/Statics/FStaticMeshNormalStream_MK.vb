' Holds a stream of per-vertex tangent-space entries for a static mesh. It reads and writes that
' stream as package binary data and converts it to and from geometry data. The binary layout is
' two Int32 header values followed by a bulk array of entries. ReadData records from the profile
' whether entries carry a binormal, and LoadGeometry reuses that flag when it rebuilds entries.
' ReadData must run, or NormalSets must be assigned, before any geometry method, because each of
' them dereferences NormalSets.
Namespace Core.Meshes.Statics

    Public Class FStaticMeshNormalStream_MK
        Inherits FileDataBase

        Public Property ItemSize As Integer
        Public Property NumVerts As Integer
        Public Property NormalSets As TBulkArray(Of FStaticMeshNormal_MK)

        Private _hasBinormals As Boolean

        Public Sub LoadGeometry(value As UPK.Utils.Meshes.IExtendedGeometryData,
                                profile As PackageProfiles.IPackageProfile)
            ' NumVerts follows the incoming vertex count even when the stream has no entries and
            ' nothing else is rebuilt.
            NumVerts = value.Vertices.Count
            Dim fnml = NormalSets.Items.FirstOrDefault
            If fnml IsNot Nothing Then
                ' The first entry's tangent W, or Nothing when that entry has no tangent, is
                ' handed to the factory; an empty stream skips this block and stays empty.
                Dim factory As New UE3TangentSpaceFactory(value, fnml.Tangent?.ToVector4?.W)
                Dim setCollection As New List(Of FStaticMeshNormal_MK)
                ' One entry is built per normal, so the rebuilt entry count equals
                ' value.Normals.Count rather than the vertex count.
                For i As Integer = 0 To value.Normals.Count - 1
                    Dim fn As New FStaticMeshNormal_MK(i, factory, _hasBinormals)
                    setCollection.Add(fn)
                Next i
                NormalSets.ReplaceItems(setCollection, profile)
            End If
        End Sub

        Public Function GetGeometryData() As UPK.Utils.Meshes.IGeometryData
            Dim result As New UPK.Utils.Meshes.GeometryData
            Dim fnml = NormalSets.Items.FirstOrDefault
            ' Only the first entry is checked; with no entries, or no normal on the first one, the
            ' result carries no normals.
            If fnml IsNot Nothing AndAlso
               fnml.Normal IsNot Nothing Then

                result.Normals = NormalSets.Items.Select(Function(x) x.Normal.ToVector).ToArray
            End If

            Return result
        End Function

        Public Function GetExtendedGeometryData() As UPK.Utils.Meshes.IExtendedGeometryData
            Dim result As New UPK.Utils.Meshes.ExtendedGeometryData
            Dim fnml = NormalSets.Items.FirstOrDefault
            If fnml IsNot Nothing AndAlso
               fnml.Normal IsNot Nothing AndAlso
               fnml.Tangent IsNot Nothing Then
                ' Every entry builds its own tangent space, and binormals and tangents are taken
                ' from that one array, so they stay index-aligned.
                Dim tangentSpaces = NormalSets.Items.Select(Function(x) x.GetTangentSpace).ToArray
                result.Binormals = tangentSpaces.Select(Function(x) x.Binormal).ToArray
                result.Tangents = tangentSpaces.Select(Function(x) x.Tangent).ToArray
            End If
            Return result
        End Function

        Protected Overrides Sub ReadData(reader As IO.Readers.IUBinaryReader, profile As PackageProfiles.IPackageProfile)
            ItemSize = reader.ReadInt32
            NumVerts = reader.ReadInt32
            NormalSets = New TBulkArray(Of FStaticMeshNormal_MK)
            ' The flag is taken once per stream and set on each item before its Read, because an
            ' item's byte layout depends on it.
            _hasBinormals = profile.Mesh.FStaticMeshLODModel.HasMKNormalStreamBinormals
            NormalSets.Read(reader, profile,
                            Sub(item, r, p)
                                item.HasBinormal = _hasBinormals
                                item.Read(r, p)
                            End Sub)

        End Sub

        Protected Overrides Sub WriteData(writer As IO.Writers.IUBinaryWriter, profile As PackageProfiles.IPackageProfile)
            writer.WriteInt32(ItemSize)
            writer.WriteInt32(NumVerts)
            NormalSets.Write(writer, profile)
        End Sub

        Public Overrides Function GetCalculatedLocalDataSize(profile As PackageProfiles.IPackageProfile) As Long
            ' 8 covers the ItemSize and NumVerts Int32 values written ahead of the array.
            Return 8 + NormalSets.GetCalculatedLocalDataSize(profile)
        End Function
    End Class

End Namespace
