' Declares a mipmap that adds a compression flag and an external marker to IMipmap, and builds an
' FTexture2DMipMap from a mip index, offset, package profile and compression flag.
Imports UPK.Utils.Compressions
Imports UPK.Utils.Core
Imports UPK.Utils.Images
Imports UPK.Utils.PackageProfiles

Namespace Adapters.Objects.Textures.Importers
    Public Interface IExternalMipmap
        Inherits IMipmap

#Region "Properties"
        ReadOnly Property CompressionFlag As CompressionFlag
        ReadOnly Property IsExternal As Boolean
#End Region

#Region "Methods"
        Function GetMipmap(mipIndex As Integer, offset As Long, profile As IPackageProfile, compressionFlag As CompressionFlag) As FTexture2DMipMap
#End Region

    End Interface
End Namespace
