Imports UPK.Utils.Adapters
Imports UPK.Utils.Core
Imports UPK.Utils.PackageProfiles

Namespace ExternalStorages.Packages

    Public Class PackageResolver
        Implements IPackageResolver

        Private _packages As New List(Of IExternalPackage)

        ''' <summary>
        ''' Register a package that will be used as external package for data lookup.
        ''' </summary>
        Public Sub RegisterPackage(ByVal package As IPackageAdapter) Implements IPackageResolver.RegisterPackage
            Dim externalPackage As New ExternalPackage(package)
            ' There is no duplicate check. A package registered twice is kept twice, and the
            ' earlier entry is found first.
            _packages.Add(externalPackage)
        End Sub

        ''' <summary>
        ''' Returns the texture source package of the one requested
        ''' </summary>
        Public Function GetTextureSourcePackage(ByVal id As IObjectIdentifier, ByVal bulkDataOffset As Long) As IExternalPackage Implements IPackageResolver.GetTextureSourcePackage
            Dim info As IExternalPackage = Nothing
            ' Packages are tried in registration order, and the first one whose source textures
            ' have a mipmap at bulkDataOffset is returned. If none match, the result stays
            ' Nothing.
            For Each externalPackage In _packages.Where(Function(x) id.GetIsExternalStorageMatch(x, True)).ToArray
                If externalPackage.GetSourceTextures(id.ObjectLowerCaseName).Any(Function(x) x.GetHasMipmap(bulkDataOffset)) Then
                    info = externalPackage
                    Exit For
                End If
            Next

            Return info
        End Function

    End Class


End Namespace
