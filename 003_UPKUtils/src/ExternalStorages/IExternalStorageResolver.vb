Imports UPK.Utils.Adapters
Imports UPK.Utils.ExternalStorages.Packages
Imports UPK.Utils.ExternalStorages.TextureFileCaches
Imports UPK.Utils.GameProfiles

Namespace ExternalStorages
    ''' <summary>
    ''' Finds the data that a package keeps outside itself: texture file caches and registered
    ''' source packages.
    ''' </summary>
    Public Interface IExternalStorageResolver

#Region "Methods"
        Sub RegisterPackage(package As IPackageAdapter)
        Function GetTextureSourcePackage(id As IObjectIdentifier, bulkDataOffset As Long) As IExternalPackage
        Function GetTFC(packageFolder As IPackageFolder, fileName As String, offset As Long, throwIfNotFound As Boolean) As ITFC
#End Region

    End Interface
End Namespace
