' Describes a replacement texture: which texture it targets, the TFC name and index holding its
' data, its dimensions and mip count, and builds mip map records from it.
Imports UPK.Utils.Adapters
Imports UPK.Utils.Compressions
Imports UPK.Utils.Core
Imports UPK.Utils.GameProfiles
Imports UPK.Utils.PackageProfiles

Namespace TexturePacks
Public Interface ITextureUpdateData
    ReadOnly Property TextureId As IObjectIdentifier
    ReadOnly Property TFCName As String
    ReadOnly Property TFCIndex As Integer
    ReadOnly Property SizeX As UInt32
    ReadOnly Property SizeY As UInt32
    ReadOnly Property MipCount As Integer

    ''' <summary>
    ''' Builds one mip map record for mipIndex using the offset, package profile and compression
    ''' flag the caller passes.
    ''' </summary>
    Function GetMip(mipIndex As Integer,
                    nextMipOffset As Long,
                    profile As IPackageProfile,
                    compressionFlag As CompressionFlag) As FTexture2DMipMap

    ''' <summary>
    ''' Unlike GetMip, takes no compression flag and yields a record per mip.
    ''' </summary>
    Function GetMips(nextMipOffset As Long,
                     profile As IPackageProfile) As IEnumerable(Of FTexture2DMipMap)
End Interface
End Namespace
