' Declares a data chunk with a 64-bit Id whose data blocks are read and written by index.
Namespace Data.Chunks
    Public Interface IPSFDataChunk
        Inherits IDataChunk

#Region "Properties"
        ReadOnly Property Id As ULong

#End Region

#Region "Methods"
        Function ReadDataBlock(index As Integer) As Byte()
        Sub WriteDataBlock(index As Integer, data As Byte())
#End Region

    End Interface
End Namespace
