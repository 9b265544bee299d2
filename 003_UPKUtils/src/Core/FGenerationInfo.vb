Imports UPK.Utils.IO
Namespace Core
    ''' <summary>
    ''' Three 32-bit counts, read and written in a fixed order: exports, names, net objects.
    ''' </summary>
    Public Class FGenerationInfo
        Inherits FileDataBase

        Public Property ExportCount As Int32
        Public Property NameCount As Int32
        Public Property NetObjectCount As Int32

        ''' <summary>
        ''' The size is the same for every profile and must match the bytes that ReadData consumes
        ''' and WriteData emits, so adding a field means changing all three members together.
        ''' </summary>
        Public Overrides Function GetCalculatedLocalDataSize(profile As PackageProfiles.IPackageProfile) As Long
            ' Three Int32 fields of 4 bytes each.
            Return 12
        End Function
        ''' <summary>
        ''' Reading in any order other than WriteData's would give each count to the wrong property.
        ''' </summary>
        Protected Overrides Sub ReadData(reader As IO.Readers.IUBinaryReader, profile As PackageProfiles.IPackageProfile)
            Me.ExportCount = reader.ReadInt32()
            Me.NameCount = reader.ReadInt32()
            Me.NetObjectCount = reader.ReadInt32()
        End Sub
        Protected Overrides Sub WriteData(writer As IO.Writers.IUBinaryWriter, profile As PackageProfiles.IPackageProfile)
            writer.WriteInt32(Me.ExportCount)
            writer.WriteInt32(Me.NameCount)
            writer.WriteInt32(Me.NetObjectCount)
        End Sub

        ''' <summary>
        ''' For example, counts 3, 10 and 0 format as "Export count=3, Name count= 10, Net object
        ''' count=0".
        ''' </summary>
        Public Overrides Function ToString() As String
            Return String.Format("Export count={0}, Name count= {1}, Net object count={2}", ExportCount, NameCount, NetObjectCount)
        End Function
    End Class
End Namespace
