Imports UPK.Utils.Compressions

Namespace Core
    ''' <summary>
    ''' Where a bulk payload lives: its offset and size on disk, its uncompressed size and the
    ''' compression that turns one into the other.
    ''' </summary>
    Public Interface IBulkDataStorage

        ReadOnly Property Offset As Long
        ReadOnly Property DiskSize As Long
        ReadOnly Property UncompressedSize As Integer
        ReadOnly Property CompressionFlag As CompressionFlag

    End Interface
End Namespace
