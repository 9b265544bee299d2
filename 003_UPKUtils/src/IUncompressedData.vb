' Data held in uncompressed form alongside its data blocks: its uncompressed range, compression
' flag, a dirty flag, inserting or appending bytes under a profile, shifting offsets, and
' recompressing with a chosen flag.
Imports UPK.Utils.Compressions
Imports UPK.Utils.Data
Imports UPK.Utils.Data.Blocks
Imports UPK.Utils.IO

Public Interface IUncompressedData : Inherits IDiskData

    ReadOnly Property UncompressedDataRange As IDataRange
    ReadOnly Property CompressionFlag As CompressionFlag
    ReadOnly Property DataBlocks As IEnumerable(Of IDataBlock)
    Property IsDirty As Boolean
    ''' <summary>
    ''' The shift takes an Integer, which is narrower than the Long offset InsertData accepts;
    ''' InsertData sizes are Integer as well.
    ''' </summary>
    Sub ShiftUncompressedOffset(increment As Integer)
    Sub InsertData(uncompressedOffset As Long, ByVal size As Integer, profile As PackageProfiles.IPackageProfile)
    Sub AppendData(uncompressedData As Byte(), profile As PackageProfiles.IPackageProfile)
    Sub RecompressData(compressionFlag As CompressionFlag)
    Sub ClearCache()

End Interface
