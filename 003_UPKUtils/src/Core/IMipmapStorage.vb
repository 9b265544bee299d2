Imports UPK.Utils.Images

Namespace Core
    Public Interface IMipmapStorage
        Inherits IMipmap

#Region "Properties"
        ReadOnly Property IsSubmip As Boolean
        ReadOnly Property IsEmpty As Boolean
        ReadOnly Property StorageType As BulkDataStorageType
        ReadOnly Property UsesTFC As Boolean
        ReadOnly Property CompressionFlag As Compressions.CompressionFlag
        ''' <summary>
        ''' True when the payload is stored outside the package (StorageType ExternalFile).
        ''' </summary>
        ReadOnly Property IsExternalFile As Boolean
        ''' <summary>
        ''' UncompressedSize is an Integer, so one stored mip is limited to Int32.MaxValue bytes.
        ''' </summary>
        ReadOnly Property UncompressedSize As Integer
#End Region

    End Interface
End Namespace
