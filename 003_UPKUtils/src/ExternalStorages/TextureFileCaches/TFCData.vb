' Loads and keeps the bytes of one bulk-data entry held in an external texture cache file, as
' described by an IBulkDataStorage. Read must run before UncompressedData returns anything but
' Nothing. AreEqual lets callers match an entry by where it sits and how large it unpacks.
Imports UPK.Utils.Compressions
Imports UPK.Utils.Core
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.PackageProfiles

Namespace ExternalStorages.TextureFileCaches
Public Class TFCData
    Private ReadOnly _data As IBulkDataStorage
    Private _uncompressedData As Byte()

    Public Sub New(data As IBulkDataStorage)
        _data = data
    End Sub

    Public ReadOnly Property UncompressedData() As Byte()
        Get
            Return _uncompressedData
        End Get
    End Property

    Public Sub Read(fileInfo As System.IO.FileInfo, profile As IPackageProfile)

        ' Once data has been loaded, later calls reuse it and do not reopen the file.
        If _uncompressedData IsNot Nothing Then
            Return
        End If

        CompressionFlags.Validate(_data.CompressionFlag)

        Using unusedArchive As New UUncompressedBinaryReader(fileInfo, 0L, profile.Id.Endianness)
            unusedArchive.Seek(_data.Offset, System.IO.SeekOrigin.Begin)
            If _data.CompressionFlag = CompressionFlag.None Then
                ' Without compression the stored bytes are taken as they are: DiskSize of them,
                ' starting at Offset.
                _uncompressedData = unusedArchive.ReadBytes(_data.DiskSize)
                Return
            End If

            _uncompressedData = CompressedChunk.ReadUncompressedData(unusedArchive, profile, _data.CompressionFlag)
        End Using
    End Sub

    Public Function AreEqual(data As IBulkDataStorage) As Boolean
        Return _data.CompressionFlag = data.CompressionFlag AndAlso
               _data.Offset = data.Offset AndAlso
               _data.UncompressedSize = data.UncompressedSize
    End Function

End Class
End Namespace
