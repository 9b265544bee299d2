' Holds one compressed block's stored size and uncompressed size, and reads or writes them as two
' integers whose widths come from the profile. Each field is 8 bytes when the profile's
' FCompressedChunkBlock sets the matching 64-bit flag and 4 otherwise, and a Nothing profile means
' 4 for both. GetCalculatedLocalDataSize, ReadData and WriteData therefore apply the same tests in
' the same order.
Imports UPK.Utils.IO
Imports UPK.Utils.Core
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.PackageProfiles

Namespace Compressions
    Public Class FCompressedChunkBlock
        Inherits FileDataBase

        Public Property DiskSize As Long
        Public Property UncompressedSize As Long

        ''' <summary>
        ''' Example: with only HasDiskSize64 set this gives 8 + 4 = 12 bytes; with neither set, or
        ''' no profile, it gives 8.
        ''' </summary>
        Public Overrides Function GetCalculatedLocalDataSize(profile As IPackageProfile) As Long
            Dim result As Long = 0
            If profile IsNot Nothing AndAlso profile.FCompressedChunkBlock.HasDiskSize64 Then
                result += 8
            Else
                result += 4
            End If
            If profile IsNot Nothing AndAlso profile.FCompressedChunkBlock.HasUncompressedSize64 Then
                result += 8
            Else
                result += 4
            End If
            Return result
        End Function

        Public Shared Function Create(diskSize As Long, uncompressedSize As Long) As FCompressedChunkBlock
            Return New FCompressedChunkBlock With {.DiskSize = diskSize, .UncompressedSize = uncompressedSize}
        End Function

        Protected Overrides Sub ReadData(reader As IUBinaryReader, profile As IPackageProfile)
            If profile IsNot Nothing AndAlso profile.FCompressedChunkBlock.HasDiskSize64 Then
                DiskSize = reader.ReadInt64(IODataType.Any)
            Else
                ' The 32-bit form is read unsigned and widened into the Long, so values up to
                ' 4294967295 survive.
                DiskSize = reader.ReadUInt32(IODataType.DiskSize)
            End If
            If profile IsNot Nothing AndAlso profile.FCompressedChunkBlock.HasUncompressedSize64 Then
                UncompressedSize = reader.ReadInt64(IODataType.Any)
            Else
                UncompressedSize = reader.ReadUInt32(IODataType.UncompressedSize)
            End If
        End Sub

        Protected Overrides Sub WriteData(writer As IUBinaryWriter, profile As IPackageProfile)
            If profile IsNot Nothing AndAlso profile.FCompressedChunkBlock.HasDiskSize64 Then
                writer.WriteInt64(DiskSize)
            Else
                ' The 32-bit form holds only values that fit a UInt32; the Long is narrowed when
                ' written.
                writer.WriteUInt32(DiskSize)
            End If
            If profile IsNot Nothing AndAlso profile.FCompressedChunkBlock.HasUncompressedSize64 Then
                writer.WriteInt64(UncompressedSize)
            Else
                writer.WriteUInt32(UncompressedSize)
            End If
        End Sub

        Public Overrides Function ToString() As String
            Return $"Comp: {DiskSize}, Uncomp: {UncompressedSize}"
        End Function
    End Class
End Namespace
