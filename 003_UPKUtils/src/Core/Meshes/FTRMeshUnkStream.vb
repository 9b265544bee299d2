' Serializes a vertex stream header, made of an item size and a vertex count, that may be followed
' by a bulk array of Int32 items. On read the header decides whether the array exists, and on
' write and sizing the presence of Data decides.
Namespace Core.Meshes
    Public Class FTRMeshUnkStream
        Inherits FileDataBase

        Public Property ItemSize As Int32
        Public Property NumVerts As Int32
        Public Property Data As TBulkArray(Of Int32ArrayItem)

        Protected Overrides Sub ReadData(reader As IO.Readers.IUBinaryReader, profile As PackageProfiles.IPackageProfile)
            ItemSize = reader.ReadInt32(IO.IODataType.Any)
            NumVerts = reader.ReadInt32(IO.IODataType.Any)
            ' If either count is zero or negative, no array is read and Data keeps its previous
            ' value, which is Nothing on a new instance.
            If ItemSize > 0 AndAlso NumVerts > 0 Then
                Data = New TBulkArray(Of Int32ArrayItem)()
                Data.Read(reader, profile)
            End If
        End Sub

        Protected Overrides Sub WriteData(writer As IO.Writers.IUBinaryWriter, profile As PackageProfiles.IPackageProfile)
            writer.WriteInt32(ItemSize)
            writer.WriteInt32(NumVerts)
            If Data IsNot Nothing Then
                Data.Write(writer, profile)
            End If
        End Sub

        Public Overrides Function GetCalculatedLocalDataSize(profile As PackageProfiles.IPackageProfile) As Long
            Dim size As Long = 0
            ' These 8 bytes cover the two header integers.
            size += 8
            If Data IsNot Nothing Then
                size += Data.GetCalculatedLocalDataSize(profile)
            End If
            Return size
        End Function
    End Class
End Namespace
