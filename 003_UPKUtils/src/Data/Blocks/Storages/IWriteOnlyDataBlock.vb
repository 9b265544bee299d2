' Declares a block for output that gives its uncompressed bytes, recompresses with a chosen method
' (returning a Long), and writes its disk data to a writer.
Imports UPK.Utils.Core
Imports UPK.Utils.Compressions
Imports UPK.Utils.IO.Writers

Namespace Data.Blocks.Storages
    Public Interface IWriteOnlyDataBlock

#Region "Methods"
        Function GetUncompressedData() As Byte()
        Function RecompressData(compressionFlag As CompressionFlag) As Long
        Sub WriteDiskData(writer As IUBinaryWriter)
#End Region

    End Interface
End Namespace
