' Declares an uncompressed data block that gives read and write byte arrays and inserts data at an
' uncompressed offset under an optional maximum block size.
Namespace Data.Blocks
    Public Interface IDataBlock
        Inherits IUncompressedData

#Region "Methods"
        Overloads Function InsertData(uncompressedOffset As Long, data As Byte(), maxBlockSize As Long?) As Byte()
        Function GetReadData() As Byte()
        Function GetWriteData() As Byte()
#End Region

    End Interface
End Namespace
