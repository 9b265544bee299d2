' Reads and writes a block of two 32-bit integers followed by a bulk array of single-value items.
' The size calculation mirrors the order used by WriteData.
Imports UPK.Utils.IO
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.PackageProfiles

Namespace Core.Meshes.Statics
    Public Class FStaticMeshShadowVolumeStream
        Inherits FileDataBase

#Region "Properties"
        Public Property ItemSize As Integer
        Public Property NumVerts As Integer
        Public Property Colors As TBulkArray(Of SingleArrayItem)
#End Region

#Region "Methods"
        Protected Overrides Sub ReadData(reader As IUBinaryReader, profile As IPackageProfile)
            ItemSize = reader.ReadInt32
            NumVerts = reader.ReadInt32
            Colors = New TBulkArray(Of SingleArrayItem)
            Colors.Read(reader, profile)
        End Sub

        Protected Overrides Sub WriteData(writer As IUBinaryWriter, profile As IPackageProfile)
            writer.WriteInt32(ItemSize)
            writer.WriteInt32(NumVerts)
            Colors.Write(writer, profile)
        End Sub

        Public Overrides Function GetCalculatedLocalDataSize(profile As IPackageProfile) As Long
            ' The 8 covers ItemSize and NumVerts at four bytes each. Colors must already be read
            ' or assigned, since its own size is added.
            Return 8 + Colors.GetCalculatedLocalDataSize(profile)
        End Function
#End Region
    End Class
End Namespace
