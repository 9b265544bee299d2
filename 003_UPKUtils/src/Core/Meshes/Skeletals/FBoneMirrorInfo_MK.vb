' Serializes a bone mirror entry as a 32-bit source bone index followed by one flip-axis byte, a
' fixed 5-byte record.
Namespace Core.Meshes.Skeletals
    Public Class FBoneMirrorInfo_MK
        Inherits FileDataBase

        Public Property SourceIndex As Int32
        Public Property BoneFlipAxis As Byte

        Protected Overrides Sub ReadData(reader As IO.Readers.IUBinaryReader, profile As PackageProfiles.IPackageProfile)
            SourceIndex = reader.ReadInt32(IO.IODataType.Any)
            BoneFlipAxis = reader.ReadByte()
        End Sub

        Protected Overrides Sub WriteData(writer As IO.Writers.IUBinaryWriter, profile As PackageProfiles.IPackageProfile)
            writer.WriteInt32(SourceIndex)
            writer.WriteByte(BoneFlipAxis)
        End Sub

        Public Overrides Function GetCalculatedLocalDataSize(profile As PackageProfiles.IPackageProfile) As Long
            ' This counts 4 bytes for the index plus 1 for the axis byte, with nothing written
            ' between them.
            Return 5
        End Function
    End Class
End Namespace
