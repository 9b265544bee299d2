' Declares a storage file outside the package that returns, using a package profile, or clears the
' bytes of a given bulk data entry.
Imports UPK.Utils.Core
Imports UPK.Utils.PackageProfiles

Namespace ExternalStorages
    Public Interface IExternalStorage

#Region "Properties"
        ReadOnly Property FileInfo As System.IO.FileInfo
#End Region

#Region "Methods"
        Function GetData(data As IBulkDataStorage, packageProfile As IPackageProfile) As Byte()
        Sub ClearData(data As IBulkDataStorage)
#End Region

    End Interface
End Namespace
