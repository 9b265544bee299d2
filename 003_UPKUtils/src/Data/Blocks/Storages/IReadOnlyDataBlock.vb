' Declares a named block read from disk, with its disk size, raw disk bytes, uncompressed bytes
' and a ClearData call.
Namespace Data.Blocks.Storages
    Public Interface IReadOnlyDataBlock

#Region "Properties"
        ReadOnly Property Name As String
        ReadOnly Property DiskSize As Long

#End Region

#Region "Methods"
        Function GetDiskData() As Byte()
        Function GetUncompressedData() As Byte()
        Sub ClearData()
#End Region

    End Interface
End Namespace
