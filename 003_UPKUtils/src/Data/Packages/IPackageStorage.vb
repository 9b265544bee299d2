' Declares the storage behind a package file: its compression, uncompressed data blocks and their
' end offset, and a factory for readers and writers. Data can be inserted at an uncompressed
' offset, or appended, optionally into a new chunk. Dirty blocks are recompressed with a chosen
' method and written to disk. Storage names are looked up by uncompressed offset.
Imports UPK.Utils.Compressions
Imports UPK.Utils.IO
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.PackageProfiles

Namespace Data.Packages
    Public Interface IPackageStorage
        Inherits IFileData

#Region "Properties"
        ReadOnly Property CompressionFlag As CompressionFlag
        ReadOnly Property UncompressedDataBlocks As IEnumerable(Of IUncompressedData)
        ReadOnly Property UncompressedDataEndOffset As Long
        ReadOnly Property BinaryIOFactory As IBinaryIOFactory
#End Region

#Region "Methods"
        Function GetStorageName(uncompressedOffset As Long) As String
        Sub RecompressDirtyBlocks(compressionFlag As CompressionFlag)
        Sub WriteDiskData(writer As IUBinaryWriter, profile As IPackageProfile)

        Sub InsertData(uncompressedOffset As Long, size As Integer, profile As IPackageProfile)
        Sub AppendData(uncompressedData As Byte(), profile As IPackageProfile, enableNewChunk As Boolean)

        Sub PrintLayout()
        Sub ClearCache()

#End Region

    End Interface
End Namespace
