' A DDS mip stored in a TFC: it reports its on-disk size, builds the bulk-data record pointing at
' a TFC offset, and writes its bytes, each shaped by the package profile.
Imports UPK.Utils.Compressions
Imports UPK.Utils.Core
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.Packages
Imports UPK.Utils.PackageProfiles

Namespace TexturePacks.TFCs
Public Interface ITFCDDSFileMip
    Inherits IMipmapStorage

    Function GetDataSizeOnDisk(profile As IPackageProfile) As Long
    Function GetStorage(tfcOffset As Long, profile As IPackageProfile) As FByteBulkData
    Sub WriteData(writer As IUBinaryWriter, profile As IPackageProfile)

End Interface
End Namespace
