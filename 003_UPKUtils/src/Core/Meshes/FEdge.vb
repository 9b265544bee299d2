' Serializes a mesh edge as two vertex indices and two face indices, using 16-bit or 32-bit fields
' as the profile dictates, and builds edges from half-edges. Read, write and size must be given
' the same profile for the written bytes to match the computed size.
Namespace Core.Meshes
    Public Class FEdge
        Inherits FileDataBase

        Public Property VertexIndexA As Int32
        Public Property VertexIndexB As Int32
        Public Property FaceIndex0 As Int32
        Public Property FaceIndex1 As Int32

        Protected Overrides Sub ReadData(reader As IO.Readers.IUBinaryReader, profile As PackageProfiles.IPackageProfile)
            ' A profile that does not support this record fails here, before any bytes are
            ' consumed.
            If Not profile.Mesh.FEdge.IsSupported Then Throw New NotSupportedException(profile.Mesh.FEdge.UnsupportedProfileMessage)
            If profile.Mesh.FEdge.HasInt16Values Then
                VertexIndexA = reader.ReadInt16()
                VertexIndexB = reader.ReadInt16()
                FaceIndex0 = reader.ReadInt16()
                FaceIndex1 = reader.ReadInt16()
            Else
                VertexIndexA = reader.ReadInt32()
                VertexIndexB = reader.ReadInt32()
                FaceIndex0 = reader.ReadInt32()
                FaceIndex1 = reader.ReadInt32()
            End If
        End Sub

        Protected Overrides Sub WriteData(writer As IO.Writers.IUBinaryWriter, profile As PackageProfiles.IPackageProfile)
            If Not profile.Mesh.FEdge.IsSupported Then Throw New NotSupportedException(profile.Mesh.FEdge.UnsupportedProfileMessage)
            ' In 16-bit mode the Int32 properties go to WriteInt16, so their values must fit the
            ' Int16 range.
            If profile.Mesh.FEdge.HasInt16Values Then
                writer.WriteInt16(VertexIndexA)
                writer.WriteInt16(VertexIndexB)
                writer.WriteInt16(FaceIndex0)
                writer.WriteInt16(FaceIndex1)
            Else
                writer.WriteInt32(VertexIndexA)
                writer.WriteInt32(VertexIndexB)
                writer.WriteInt32(FaceIndex0)
                writer.WriteInt32(FaceIndex1)
            End If
        End Sub

        Public Overrides Function GetCalculatedLocalDataSize(profile As PackageProfiles.IPackageProfile) As Long
            ' Four fields of 2 or 4 bytes give 8 or 16 bytes. Unlike Read and Write, this does not
            ' check IsSupported.
            Return If(profile.Mesh.FEdge.HasInt16Values, 8, 16)
        End Function

        ''' <summary>
        ''' Pairs two half-edges into one shared edge. Both vertices come from the first half-edge,
        ''' and each half-edge supplies one face.
        ''' </summary>
        Public Shared Function FromHalfEdges(edge1 As UPK.Utils.Meshes.IHalfEdge, edge2 As UPK.Utils.Meshes.IHalfEdge) As FEdge
            Return New FEdge() With {
                .FaceIndex0 = edge1.FaceIndex,
                .FaceIndex1 = edge2.FaceIndex,
                .VertexIndexA = edge1.VertexIndex1,
                .VertexIndexB = edge1.VertexIndex2
            }
        End Function

        ''' <summary>
        ''' A lone half-edge becomes an edge with only one face, so FaceIndex1 is set to -1 for the
        ''' missing neighbour.
        ''' </summary>
        Public Shared Function FromHalfEdge(edge As UPK.Utils.Meshes.IHalfEdge) As FEdge
            Return New FEdge() With {
                .FaceIndex0 = edge.FaceIndex,
                .FaceIndex1 = -1,
                .VertexIndexA = edge.VertexIndex1,
                .VertexIndexB = edge.VertexIndex2
            }
        End Function
    End Class
End Namespace
