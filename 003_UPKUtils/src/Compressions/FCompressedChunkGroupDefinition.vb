' Describes a named group of chunks: a name, the group's own uncompressed and disk ranges from the
' base class, and an array of the chunk definitions inside it. Reading, writing and size
' calculation all walk these parts in that order, name first, so the three methods must stay in
' step.
Imports UPK.Utils.IO
Imports UPK.Utils.Core
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.PackageProfiles

Namespace Compressions
    Public Class FCompressedChunkGroupDefinition
        Inherits FCompressedChunkDefinitionBase

        ''' <summary>
        ''' Created by ReadData; WriteData and GetCalculatedLocalDataSize expect it to be present
        ''' already.
        ''' </summary>
        Private Name As FString
        ''' <summary>
        ''' The chunks in this group, read after the group's own ranges and sized with the same
        ''' profile.
        ''' </summary>
        Public CompressedChunkDefinitions As TArray(Of FCompressedChunkDefinition)

        Public Overrides Function GetCalculatedLocalDataSize(profile As IPackageProfile) As Long
            Dim result As Long = 0

            result += Name.GetCalculatedLocalDataSize(profile)
            result += MyBase.GetCalculatedLocalDataSize(profile)
            result += CompressedChunkDefinitions.GetCalculatedLocalDataSize(profile)
            Return result
        End Function

        Protected Overrides Sub ReadData(reader As IUBinaryReader, profile As IPackageProfile)
            ' Checked before the name is read, so an unsupported profile fails without consuming
            ' bytes; the base check runs again later.
            If Not profile.FCompressedChunkDefinition.IsSupported Then
                Throw New NotSupportedException(profile.FCompressedChunkDefinition.UnsupportedProfileMessage)
            End If
            Name = New FString
            Name.Read(reader, profile)

            ' Reads the group's two ranges after the base applies the profile's offset and size
            ' widths to them.
            MyBase.ReadData(reader, profile)
            CompressedChunkDefinitions = New TArray(Of FCompressedChunkDefinition)
            CompressedChunkDefinitions.Read(reader, profile)
        End Sub

        Protected Overrides Sub WriteData(writer As IUBinaryWriter, profile As IPackageProfile)
            If Not profile.FCompressedChunkDefinition.IsSupported Then
                Throw New NotSupportedException(profile.FCompressedChunkDefinition.UnsupportedProfileMessage)
            End If
            Name.Write(writer, profile)
            MyBase.WriteData(writer, profile)
            CompressedChunkDefinitions.Write(writer, profile)
        End Sub

        Public Shared Function Create(uncompressedOffset As Long, uncompressedSize As Long, compressedOffset As Long, compressedSize As Long, profile As IPackageProfile) As FCompressedChunkGroupDefinition
            Dim result As New FCompressedChunkGroupDefinition With
                {
                    .Name = FString.CreateASCIISTring("Other"),
                    .UncompressedDataRange = UDataBlockRange.Create(UDataBlockFormat.OffsetSize, uncompressedOffset, uncompressedSize),
                    .DiskDataRange = UDataBlockRange.Create(UDataBlockFormat.OffsetSize, compressedOffset, compressedSize)
                }
            InitStorageDataSize(result, profile)
            Throw New NotImplementedException("FCompressedChunkGroupDefinition creation is not implemented")
        End Function

        Public Overrides Function ToString() As String
            Return $"FCompressedChunkGroupDefinition: Comp {DiskDataRange}, Uncomp {UncompressedDataRange}: {Name}"
        End Function
    End Class
End Namespace
