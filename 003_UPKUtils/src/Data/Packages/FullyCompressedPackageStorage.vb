' Stores a package body that is one compressed chunk, built from the given header in the
' constructor and passed straight to the base Initialize, so ReadData has nothing to do.
' AppendData grows that chunk when it is the last block on disk; otherwise the base re-append path
' removes the blocks that follow it and appends their bytes again.
Imports UPK.Utils.Data.Chunks

Namespace Data.Packages
Public Class FullyCompressedPackageStorage
    Inherits PackageStorageBase

    Private _packageData As IEnumerable(Of UPK.Utils.Packages.Info.IPackageDataInfo)
    Private _dataChunk As PackageFullyCompressedPackageDataChunk

    Public Sub New(fileInfo As System.IO.FileInfo, endianness As IO.Endianness, header As Compressions.FCompressedChunkHeader, compressionFlag As Compressions.CompressionFlag, profile As PackageProfiles.IPackageProfile)
        MyBase.New(fileInfo, endianness)
        ' The chunk and the block list are set up here rather than in ReadData, so the storage can
        ' be used as soon as it is constructed.
        _dataChunk = New PackageFullyCompressedPackageDataChunk(fileInfo, header, compressionFlag, profile)

        Initialize(New IUncompressedData() {_dataChunk}, profile, compressionFlag)
    End Sub

    Public Overrides Function GetCalculatedLocalDataSize(profile As PackageProfiles.IPackageProfile) As Long
        Return _dataChunk.GetCalculatedLocalDataSize(profile)
    End Function

    Public Overrides Sub AppendData(uncompressedData() As Byte, profile As PackageProfiles.IPackageProfile, enableNewChunk As Boolean)
        ' The chunk is the tail only when the last block starts at the chunk's disk offset, and
        ' only then can the data go straight into it.
        If UncompressedDataBlocks.Last.DiskDataRange.Offset = _dataChunk.DiskDataRange.Offset Then
            _dataChunk.AppendData(uncompressedData, profile)
            ReloadBlocks()
        Else
            ' This base method calls AppendData again after removing the trailing blocks, and then
            ' the chunk is the tail.
            AppendDataAfterUncompressedBlock(_dataChunk, uncompressedData, profile, enableNewChunk)
        End If
    End Sub

    Protected Overrides Sub ReadData(reader As IO.Readers.IUBinaryReader, profile As PackageProfiles.IPackageProfile)
    End Sub

    Protected Overrides Sub WriteData(writer As IO.Writers.IUBinaryWriter, profile As PackageProfiles.IPackageProfile)
        _dataChunk.Write(writer, profile)
    End Sub
End Class
End Namespace
