' Names a package data block and its range in uncompressed data.
Imports UPK.Utils.IO

Namespace Packages.Info
Public Interface IPackageDataInfo
    ReadOnly Property UncompressedDataRange As IDataRange
    ReadOnly Property Name As String
End Interface
End Namespace
