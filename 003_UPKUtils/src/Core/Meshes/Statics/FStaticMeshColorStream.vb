' Holds a per-vertex color block: an ItemSize and NumVerts header, followed by a bulk array of
' colors when the count is positive. ReadData, WriteData and GetCalculatedLocalDataSize handle the
' same parts in the same order, so they must change together. LoadGeometry and
' GetExtendedGeometryData move colors between this block and the shared extended geometry model.
Option Strict On
Option Explicit On
Option Infer On

Imports UPK.Utils.Meshes
Imports UPK.Utils.PackageProfiles
Imports UPK.Utils.IO
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers

Namespace Core.Meshes.Statics

    Public Class FStaticMeshColorStream
        Inherits FileDataBase
        Public Property ItemSize As Integer
        Public Property NumVerts As Integer
        Public Property Colors As TBulkArray(Of FColor)

        ''' <summary>
        ''' Colors are replaced only when a non-empty array was already read. A block read with zero
        ''' vertices stays empty and NumVerts keeps its value, so this method never adds colors to a
        ''' mesh that had none.
        ''' </summary>
        Public Sub LoadGeometry(value As IExtendedGeometryData, profile As IPackageProfile)
            If Colors IsNot Nothing AndAlso Colors.Count > 0 Then
                Colors.ReplaceItems(value.VertexColors, profile)
                NumVerts = value.VertexColors.Count()
            End If
        End Sub

        Public Function GetExtendedGeometryData() As IExtendedGeometryData
            Dim result As New ExtendedGeometryData()
            If Colors IsNot Nothing Then
                result.VertexColors = Colors.Items
            End If
            Return result
        End Function

        Protected Overrides Sub ReadData(reader As IUBinaryReader,
                                         profile As IPackageProfile)
            If profile.Mesh.FStaticMeshColorStream.IsSupported = False Then
                Throw New NotSupportedException(profile.Mesh.FStaticMeshColorStream.UnsupportedProfileMessage)
            End If
            ItemSize = reader.ReadInt32(IODataType.Any)
            NumVerts = reader.ReadInt32(IODataType.Any)

            ' Colors is created only for a positive count. For zero it stays Nothing, and
            ' GetExtendedGeometryData then leaves VertexColors unset.
            If NumVerts > 0 Then
                Colors = New TBulkArray(Of FColor)
                Colors.Read(reader, profile)
            End If
        End Sub

        Protected Overrides Sub WriteData(writer As IUBinaryWriter,
                                          profile As IPackageProfile)
            If profile.Mesh.FStaticMeshColorStream.IsSupported = False Then
                Throw New NotSupportedException(profile.Mesh.FStaticMeshColorStream.UnsupportedProfileMessage)
            End If
            writer.WriteInt32(ItemSize)
            writer.WriteInt32(NumVerts)

            If NumVerts > 0 Then
                Colors.Write(writer, profile)
            End If
        End Sub

        Public Overrides Function GetCalculatedLocalDataSize(profile As IPackageProfile) As Long
            ' The starting 8 bytes cover the two Int32 header fields, so zero vertices gives a
            ' size of 8.
            Dim result As Long = 8
            If NumVerts > 0 Then
                result += Colors.GetCalculatedLocalDataSize(profile)
            End If
            Return result
        End Function
    End Class

End Namespace
