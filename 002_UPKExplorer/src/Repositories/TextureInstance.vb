' Wraps one texture from one package and lazily loads its mipmaps, its actual width and its
' texture data, so that a texture can be registered without reading all of its mip data.
' GetFirstMip and GetMips share the cached _mips list: a first-mip load is reused until GetMips
' replaces it with every mip. ClearMipData drops that cache and the proxy offset matches, and
' LoadData calls it once the data has been built. The id can be renamed through RemapId, and
' IsSourceTextureMatch answers whether a proxy's bulk data offset points into this texture.
Imports UPK.Utils.Adapters.Objects.Textures
Imports UPK.Utils.Images
Imports UPK.Utils.ExternalStorages
Imports UPK.Utils.Adapters
Imports UPK.Utils.GameProfiles

Namespace Repositories
Public Class TextureInstance
    Implements ITextureInstance

    Private ReadOnly _gameComponent As IGameComponent
    Private _data As ITextureData

    'complex lazy loading of texture data
    Private _actualSizeX As UInteger?
    ''' <summary>
    ''' Holds either the first-used mip or all mips, depending on which of GetFirstMip or GetMips
    ''' last loaded it; Nothing after ClearMipData.
    ''' </summary>
    Private _mips As IEnumerable(Of IMipmapAdapter)
    Private _isFirstMipLoaded As Boolean
    Private _areAllMipsLoaded As Boolean
    Private _storageType As StorageType?

    ''' <summary>
    ''' Search for a match in LZO archive in package containing a proxy.
    ''' </summary>
    ''' <remarks>Using a class level List to store matches. Matches will only be
    ''' added here if the offset is a match. This prevents us from checking the same
    ''' offset twice.</remarks>
    Private ReadOnly _proxyOffsetMatches As New List(Of Long)

    Public Sub New(package As IPackageAdapter,
                   texture As ITexture2DAdapter,
                   gameComponent As IGameComponent)
        If package Is Nothing Then Throw New ArgumentNullException(NameOf(package))
        If texture Is Nothing Then Throw New ArgumentNullException(NameOf(texture))
        If gameComponent Is Nothing Then Throw New ArgumentNullException(NameOf(gameComponent))

        _gameComponent = gameComponent

        _Id = texture.Id
        _Package = package
        _Texture = texture
        ' Width divided by height from the texture header, for example 1024 by 512 gives 2.
        _AspectRatio = texture.SizeX / texture.SizeY
    End Sub

    Public ReadOnly Property Id As String Implements IReadOnlyTextureInstance.Id

    ''' <summary>
    ''' Gets the original texture identity of a proxy texture.
    ''' </summary>
    Public ReadOnly Property ProxyId As String

    ''' <summary>
    ''' Gets the UPK that contains this instance.
    ''' </summary>
    Public ReadOnly Property Package As IPackageAdapter Implements IReadOnlyTextureInstance.Package

    ''' <summary>
    ''' Gets the instanced texture.
    ''' </summary>
    Public ReadOnly Property Texture As ITexture2DAdapter Implements IReadOnlyTextureInstance.Texture

    ''' <summary>
    ''' Gets the texture size width / height.
    ''' </summary>
    Public ReadOnly Property AspectRatio As Double Implements ITextureInstance.AspectRatio

    Public Property IsMultiInstance As Boolean Implements ITextureInstance.IsMultiInstance

    Public Property DuplicateIdCheck As DuplicateIdCheck Implements ITextureInstance.DuplicateIdCheck

    ''' <summary>
    ''' Gets the texture data if loaded. Returns null if not yet loaded.
    ''' </summary>
    Public ReadOnly Property Data As ITextureData Implements IReadOnlyTextureInstance.Data
        Get
            Return _data
        End Get
    End Property

    Public Sub RemapId(suffix As Integer) Implements ITextureInstance.RemapId
        Texture.ObjectId.Remap(suffix)
        ' Re-reads Id from the remapped object id so the cached Id follows the new suffix.
        _Id = Texture.Id
    End Sub

    ''' <summary>
    ''' Matches only when the proxy id refers to this package as its external storage. After that, a
    ''' positive GetHasMipmap result for an offset is cached, so asking about offset 4096 a second
    ''' time skips the mipmap lookup. Negative results are not cached and are checked again on each
    ''' call.
    ''' </summary>
    Public Function IsSourceTextureMatch(proxyTextureId As IObjectIdentifier, bulkDataOffset As Long) As Boolean Implements ITextureInstance.IsSourceTextureMatch
        Dim result As Boolean = False
        If proxyTextureId.GetIsExternalStorageMatch(Package, False) Then
            If _proxyOffsetMatches.Contains(bulkDataOffset) Then
                result = True
            Else
                result = Texture.GetHasMipmap(bulkDataOffset)
                If result Then
                    _proxyOffsetMatches.Add(bulkDataOffset)
                End If
            End If
        End If
        Return result
    End Function

    Public Function GetFirstMip() As IMipmapAdapter Implements ITextureInstance.GetFirstMip
        ' After GetMips has run, this flag is already set, so the full list is reused and its
        ' first entry is returned.
        If Not _isFirstMipLoaded Then
            _mips = Texture.GetMipmaps(MipLoadMode.FirstUsed, AccessMode.ReadOnly, False)
            _isFirstMipLoaded = True
        End If
        ' Returns Nothing when the texture has no mips.
        Return _mips.FirstOrDefault
    End Function

    Public Function GetMips() As IEnumerable(Of IMipmapAdapter) Implements ITextureInstance.GetMips
        If Not _areAllMipsLoaded Then
            _mips = Texture.GetMipmaps(MipLoadMode.All, AccessMode.ReadOnly, False)
            _isFirstMipLoaded = True
            _areAllMipsLoaded = True
        End If

        Return _mips
    End Function

    ''' <summary>
    ''' Prefers the width of the first loaded mip and falls back to the header SizeX when there are
    ''' no mips. The result is cached for the instance's lifetime, and ClearMipData does not reset
    ''' it.
    ''' </summary>
    Public Function GetActualSizeX() As UInteger Implements ITextureInstance.GetActualSizeX
        If _actualSizeX IsNot Nothing Then Return _actualSizeX.Value

        GetFirstMip()
        If _mips.Any Then
            _actualSizeX = _mips.First.SizeX
        Else
            _actualSizeX = CUInt(Texture.SizeX)
        End If
        Return _actualSizeX.Value
    End Function

    Public Function GetStorageType() As StorageType Implements ITextureInstance.GetStorageType
        ' Queries the first mip before StorageType is read, so the storage type is read only after
        ' the mipmaps have been loaded at least once.
        GetFirstMip()
        Return Texture.StorageType
    End Function

    Public Sub LoadData(resolver As IExternalStorageResolver, duplicateIdCheck As DuplicateIdCheck) Implements IReadOnlyTextureInstance.LoadData
        ' Runs only once; later calls keep the first TextureData even if they pass a different
        ' resolver or check.
        If _data IsNot Nothing Then Return

        GetFirstMip()
        _data = New TextureData(_Texture, resolver, _gameComponent, _mips.FirstOrDefault, duplicateIdCheck)
        ' Releases the mips and the offset cache once TextureData has taken the first mip, so
        ' later mip calls reload from Texture.
        ClearMipData()
    End Sub

    Public Sub ClearMipData() Implements ITextureInstance.ClearMipData
        _mips = Nothing
        _isFirstMipLoaded = False
        _areAllMipsLoaded = False
        _proxyOffsetMatches.Clear()
    End Sub

    Public Overrides Function ToString() As String
        ' Gives package file name:id, then width x height, pixel format and texture file cache
        ' name.
        Return $"{Package.FileInfo.Name}:{Texture.Id} {Texture.SizeX}x{Texture.SizeY} {Texture.PixelFormat} {Texture.TextureFileCacheName}"
    End Function
End Class
End Namespace
