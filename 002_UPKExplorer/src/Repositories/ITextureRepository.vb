' Declares the store of texture definitions. TextureRepositoryProvider fills it through Register
' for each texture of a package. It then calls ResolveProxyTexture on each ProxyTextures entry and
' LoadData on each AllTextures entry. HasTexture tests an id together with a pixel format, as
' Workspace does when collecting import files.
Imports UPK.Utils.Adapters
Imports UPK.Utils.Adapters.Objects.Textures
Imports UPK.Utils.ExternalStorages
Imports UPK.Utils.GameProfiles

Namespace Repositories
    Public Interface ITextureRepository

        ReadOnly Property IdentifiedTextures As IEnumerable(Of IdentifiedTexture)
        ReadOnly Property Textures As IEnumerable(Of ITextureDefinition)
        ReadOnly Property ProxyTextures As IEnumerable(Of ITextureDefinition)
        ReadOnly Property AllTextures As IEnumerable(Of ITextureDefinition)
        ReadOnly Property ResolvedProxyTextureCount As Integer
        ReadOnly Property DuplicateIdCheckMode As DuplicateIdCheckMode
        Function HasTexture(ByVal key As String, ByVal format As UPixelFormat) As Boolean
        Sub RebuildIds()
        Sub Register(ByVal package As IPackageAdapter, ByVal texture As ITexture2DAdapter, ByVal resolver As IExternalStorageResolver, ByVal gameComponent As IGameComponent)
        Sub ResolveProxyTexture(ByVal proxy As ITextureDefinition)

    End Interface
End Namespace
