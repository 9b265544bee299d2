' Declares the steps of updating a package. Table sizes, object updates and patches change its
' metadata, and UpdateTextures returns one package result. Write saves the package to a target
' file, optionally with a PSF file.
Imports UPK.Utils.Adapters.Updaters.Results
Imports UPK.Utils.GamePatches
Imports UPK.Utils.Packages
Imports UPK.Utils.TexturePacks

Namespace Adapters.Updaters
    Public Interface IPackageUpdater
#Region "Methods"
        'Update Metadata
        Sub UpdateTables(tables As IReadOnlyDictionary(Of DataBlockKeys, Integer))
        Sub UpdateObjects(updates As IEnumerable(Of ObjectUpdateResult))
        Sub ApplyPatch(patch As PackagePatch)

        'Update Textures
        Function UpdateTextures(textureUpdates As IEnumerable(Of TextureUpdate)) As IPackageUpdateResult

        'Write Package
        Sub Write(targetFile As System.IO.FileInfo, Optional psfFile As System.IO.FileInfo = Nothing)

#End Region

    End Interface
End Namespace
