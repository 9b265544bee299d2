' Single entry point for external data sources. Texture file cache requests go to a TFCResolver
' built from the game root directory and game. Package registration and texture source lookups go
' to a PackageResolver. Every member only forwards, and implementing IPackageResolver lets the
' same object serve where a package resolver is expected.
Imports System.IO
Imports UPK.Utils.Adapters
Imports UPK.Utils.Core
Imports UPK.Utils.ExternalStorages.Packages
Imports UPK.Utils.ExternalStorages.TextureFileCaches
Imports UPK.Utils.GameProfiles
Imports UPK.Utils.PackageProfiles

Namespace ExternalStorages


    Public Class ExternalStorageResolver
        Implements IExternalStorageResolver, IPackageResolver

        Private ReadOnly _tfcResolver As ITFCResolver
        Private ReadOnly _packageResolver As IPackageResolver

        ''' <summary>
        ''' Both resolvers are created once per instance, so registered packages are visible only
        ''' through this instance.
        ''' </summary>
        Public Sub New(ByVal rootGameDirectory As DirectoryInfo, ByVal game As IGame)
            _tfcResolver = New TFCResolver(rootGameDirectory, game)
            _packageResolver = New PackageResolver
        End Sub

        ''' <summary>
        ''' Register a package that will be used as external package for data lookup.
        ''' </summary>
        Public Sub RegisterPackage(ByVal package As IPackageAdapter) Implements IExternalStorageResolver.RegisterPackage, IPackageResolver.RegisterPackage
            ' Each registration is passed to the inner resolver without checks here.
            _packageResolver.RegisterPackage(package)
        End Sub

        ''' <summary>
        ''' Returns the texture source package of the one requested
        ''' </summary>
        Public Function GetTextureSourcePackage(ByVal id As IObjectIdentifier, ByVal bulkDataOffset As Long) As IExternalPackage Implements IExternalStorageResolver.GetTextureSourcePackage, IPackageResolver.GetTextureSourcePackage
            Return _packageResolver.GetTextureSourcePackage(id, bulkDataOffset)
        End Function

        Public Function GetTFC(ByVal packageFolder As IPackageFolder, ByVal fileName As String, ByVal offset As Long, ByVal throwIfNotFound As Boolean) As ITFC Implements IExternalStorageResolver.GetTFC
            ' throwIfNotFound is passed through, so a missing cache either throws or is reported
            ' by the return value, as the inner resolver decides.
            Return _tfcResolver.GetTFC(packageFolder, fileName, offset, throwIfNotFound)
        End Function

    End Class
End Namespace
