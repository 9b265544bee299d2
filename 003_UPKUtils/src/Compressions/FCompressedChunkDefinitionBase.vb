' Shared base for chunk descriptions: two offset-size ranges, stored in order with the
' uncompressed range first and the disk range second. Before each read or write, the profile's
' HasOffsets64 and HasSize64 are copied onto both ranges, so their field widths follow the profile
' rather than their defaults.
Imports UPK.Utils.IO
Imports UPK.Utils.Core
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.PackageProfiles

Namespace Compressions
    Public MustInherit Class FCompressedChunkDefinitionBase
        Inherits FileDataBase

        Public Property UncompressedDataRange As New UDataBlockRange(UDataBlockFormat.OffsetSize)
        Public Property DiskDataRange As New UDataBlockRange(UDataBlockFormat.OffsetSize)

        ''' <summary>
        ''' True only after loading, and only when the disk and uncompressed sizes match, which is
        ''' the equal-size case Compressor treats as raw data.
        ''' </summary>
        Public ReadOnly Property IsUncompressed As Boolean
            Get
                Return IsLoaded AndAlso DiskDataRange.Size = UncompressedDataRange.Size
            End Get
        End Property

        ''' <summary>
        ''' Uses whatever 64-bit settings the ranges hold now, so it matches the stream only after
        ''' Create, ReadData or WriteData has applied the profile.
        ''' </summary>
        Public Overrides Function GetCalculatedLocalDataSize(profile As IPackageProfile) As Long
            Dim result As Long = 0
            result += UncompressedDataRange.GetCalculatedLocalDataSize(profile)
            result += DiskDataRange.GetCalculatedLocalDataSize(profile)
            Return result
        End Function

        Protected Overrides Sub ReadData(reader As IUBinaryReader, profile As IPackageProfile)
            If Not profile.FCompressedChunkDefinition.IsSupported Then
                Throw New NotSupportedException(profile.FCompressedChunkDefinition.UnsupportedProfileMessage)
            End If
            ' Must run before the range reads, since each range reads its offset and size at the
            ' widths set here.
            InitStorageDataSize(Me, profile)

            UncompressedDataRange.Read(reader, profile)
            DiskDataRange.Read(reader, profile)
        End Sub

        Protected Overrides Sub WriteData(writer As IUBinaryWriter, profile As IPackageProfile)
            If Not profile.FCompressedChunkDefinition.IsSupported Then
                Throw New NotSupportedException(profile.FCompressedChunkDefinition.UnsupportedProfileMessage)
            End If
            InitStorageDataSize(Me, profile)

            UncompressedDataRange.Write(writer, profile)
            DiskDataRange.Write(writer, profile)
        End Sub

        Protected Shared Sub InitStorageDataSize(chunk As FCompressedChunkDefinitionBase, profile As IPackageProfile)
            InitStorageDataSize(chunk.UncompressedDataRange, profile)
            InitStorageDataSize(chunk.DiskDataRange, profile)
        End Sub

        ''' <summary>
        ''' The profile must not be Nothing; both widths come from its FCompressedChunkDefinition
        ''' settings.
        ''' </summary>
        Protected Shared Sub InitStorageDataSize(dataBlock As UDataBlockRange, profile As IPackageProfile)
            dataBlock.HasOffsets64 = profile.FCompressedChunkDefinition.HasOffsets64
            dataBlock.HasSize64 = profile.FCompressedChunkDefinition.HasSize64
        End Sub

    End Class
End Namespace
