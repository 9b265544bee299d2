' Declares a mipmap update result that adds its on-disk bulk data range, uncompressed size and
' compression flag to IMipmap.
Imports UPK.Utils.Compressions
Imports UPK.Utils.Core
Imports UPK.Utils.Images

Namespace Adapters.Updaters.Results
    Public Interface IMipmapUpdateResult
        Inherits IMipmap

#Region "Properties"
        ReadOnly Property BulkDataOnDisk As UDataBlockRange
        ReadOnly Property UncompressedSize As Integer
        ReadOnly Property Compression As CompressionFlag
#End Region

    End Interface
End Namespace
