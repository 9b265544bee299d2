' Exposes a loaded package as a read-only external data source. File info, bulk data reads and
' source texture lookups go straight to the wrapped package. Clearing data is refused. The
' lowercased package name is computed once, for matching against object identifiers.
Imports System.IO
Imports UPK.Utils.Adapters
Imports UPK.Utils.Adapters.Objects.Textures
Imports UPK.Utils.Core
Imports UPK.Utils.PackageProfiles

Namespace ExternalStorages.Packages

    Public Class ExternalPackage
        Implements IExternalPackage

        Private ReadOnly _package As IPackageAdapter
        Private ReadOnly _packageLowerCaseName As String

        Public Sub New(ByVal package As IPackageAdapter)
            ' Rejecting Nothing here means every later member can use _package without checks.
            If package Is Nothing Then Throw New ArgumentNullException(NameOf(package))

            _package = package
            ' Lowercased at construction, so later changes to the package name are not reflected.
            _packageLowerCaseName = _package.PackageNameWithoutExtension.ToLower()
        End Sub

        Public ReadOnly Property FileInfo As FileInfo Implements IExternalPackage.FileInfo
            Get
                Return _package.FileInfo
            End Get
        End Property

        Public ReadOnly Property PackageLowerCaseName As String Implements IExternalPackage.PackageLowerCaseName
            Get
                Return _packageLowerCaseName
            End Get
        End Property

        Public Sub ClearData(ByVal data As IBulkDataStorage) Implements IExternalPackage.ClearData
            ' Always throws: data of an external package is only read, never released through this
            ' wrapper.
            Throw New InvalidOperationException("Cannot clear data from external package")
        End Sub

        Public Function GetData(ByVal data As IBulkDataStorage, ByVal profile As IPackageProfile) As Byte() Implements IExternalPackage.GetData
            Return _package.GetData(data)
        End Function

        Public Function GetSourceTextures(ByVal textureObjectNameLowerCase As String) As IEnumerable(Of ITexture2DAdapter) Implements IExternalPackage.GetSourceTextures
            ' The name passed in is expected already lowercased and is forwarded unchanged.
            Return _package.GetSourceTextures(textureObjectNameLowerCase)
        End Function
    End Class

End Namespace
