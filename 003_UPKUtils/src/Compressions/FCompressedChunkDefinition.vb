' Describes one compressed chunk as an uncompressed offset-size range and a disk offset-size
' range, with an optional extra 32-bit value after them. Reading and writing check that the
' profile supports chunk definitions and let the base class handle the two ranges. They then
' handle the extra value only when the profile sets HasUnknownInt32AfterCompressedSize. The
' profile must not be Nothing here, since its settings are read directly.
Imports UPK.Utils.IO
Imports UPK.Utils.Core
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.PackageProfiles

Namespace Compressions
    Public Class FCompressedChunkDefinition
        Inherits FCompressedChunkDefinitionBase

        ''' <summary>
        ''' Kept only so it can be written back as it was read; no other member uses it.
        ''' </summary>
        Private _unknownInt32AfterCompressedSize As Int32

        Public Overrides Function GetCalculatedLocalDataSize(profile As IPackageProfile) As Long
            Dim result As Long = 0

            result += MyBase.GetCalculatedLocalDataSize(profile)
            ' Adds 4 bytes to the base size for the extra value, under the same test ReadData and
            ' WriteData use.
            If profile.FCompressedChunkDefinition.HasUnknownInt32AfterCompressedSize Then
                result += 4
            End If
            Return result
        End Function

        Protected Overrides Sub ReadData(reader As IUBinaryReader, profile As IPackageProfile)
            If Not profile.FCompressedChunkDefinition.IsSupported Then
                Throw New NotSupportedException(profile.FCompressedChunkDefinition.UnsupportedProfileMessage)
            End If
            MyBase.ReadData(reader, profile)
            If profile.FCompressedChunkDefinition.HasUnknownInt32AfterCompressedSize Then
                ' Read after both base ranges, so it sits after the disk range in the stream.
                _unknownInt32AfterCompressedSize = reader.ReadInt32(IODataType.Any)
            End If
        End Sub

        Protected Overrides Sub WriteData(writer As IUBinaryWriter, profile As IPackageProfile)
            If Not profile.FCompressedChunkDefinition.IsSupported Then
                Throw New NotSupportedException(profile.FCompressedChunkDefinition.UnsupportedProfileMessage)
            End If
            MyBase.WriteData(writer, profile)
            If profile.FCompressedChunkDefinition.HasUnknownInt32AfterCompressedSize Then
                writer.WriteInt32(_unknownInt32AfterCompressedSize)
            End If
        End Sub

        ''' <summary>
        ''' Builds a chunk in memory from offsets and sizes, then applies the profile's 64-bit
        ''' offset and size settings to both ranges so later size calculations and writes use the
        ''' right widths.
        ''' </summary>
        Public Shared Function Create(uncompressedOffset As Long, uncompressedSize As Long, compressedOffset As Long, compressedSize As Long, profile As IPackageProfile) As FCompressedChunkDefinition
            Dim result As New FCompressedChunkDefinition
            result.UncompressedDataRange = Core.UDataBlockRange.Create(UDataBlockFormat.OffsetSize, uncompressedOffset, uncompressedSize)
            result.DiskDataRange = Core.UDataBlockRange.Create(UDataBlockFormat.OffsetSize, compressedOffset, compressedSize)
            InitStorageDataSize(result, profile)
            Return result
        End Function

        Public Overrides Function ToString() As String
            Return $"FCompressedChunkDefinition: Comp {DiskDataRange}, Uncomp {UncompressedDataRange}"
        End Function
    End Class
End Namespace
