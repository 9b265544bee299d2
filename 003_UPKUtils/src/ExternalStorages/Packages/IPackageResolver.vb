' Declares a registry of packages that finds the source package of a texture by object identifier
' and bulk data offset.
Imports UPK.Utils.Adapters

Namespace ExternalStorages.Packages
    Public Interface IPackageResolver

#Region "Methods"
        Sub RegisterPackage(package As IPackageAdapter)
        Function GetTextureSourcePackage(id As IObjectIdentifier, bulkDataOffset As Long) As IExternalPackage
#End Region

    End Interface
End Namespace
