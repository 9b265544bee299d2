' Factory interface that wraps raw package records (names, exports, imports and object references)
' in adapter interfaces and turns an export adapter into an object adapter. Package exposes the
' package that these adapters belong to.
Imports UPK.Utils.Adapters.Objects
Imports UPK.Utils.Adapters.Updaters
Imports UPK.Utils.BinaryExports
Imports UPK.Utils.Core
Imports UPK.Utils.GameProfiles.IdRemappings
Imports UPK.Utils.Packages

Namespace Adapters
    Public Interface IAdapterFactory
        ReadOnly Property Package As IPackageAdapter
        Function CreateNameAdapter(name As UNameIndex) As INameAdapter
        ''' <summary>
        ''' Export creation is the only factory method here that also needs an index and a package
        ''' id remapping.
        ''' </summary>
        Function CreateObjectExportAdapter(value As FObjectExport, packageIdRemapping As IPackageRemapping, index As Integer) _
            As IObjectExportAdapter
        Function CreateObjectImportAdapter(value As FObjectImport) As IObjectImportAdapter
        Function CreateObjectReferenceAdapter(value As UObjectReference) As IObjectReferenceAdapter
        Function CreateObjectAdapter(objectExport As IObjectExportAdapter, forceLoadDedicatedAdapter As Boolean) As IObjectAdapter
    End Interface
End Namespace
