' Declares PSF storage whose blocks are read and written by chunk Id and block index. IsDirty
' reports pending changes, dirty blocks can be recompressed, and the whole file is written with a
' package profile.
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.PackageProfiles

Namespace Data.PSF
    Public Interface IPSFStorage

#Region "Properties"
        ReadOnly Property IsDirty As Boolean
#End Region

#Region "Methods"
        Sub WritePSFFile(writer As IUBinaryWriter, profile As IPackageProfile)
        Sub RecompressDirtyBlocks()
        Function ReadDataBlock(id As ULong, index As Integer) As Byte()
        Sub WriteDataBlock(id As ULong, index As Integer, data As Byte())
#End Region

    End Interface
End Namespace
