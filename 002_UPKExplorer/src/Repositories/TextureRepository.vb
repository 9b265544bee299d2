' Collects registered textures into identified groups keyed by id, and keeps textures stored in an
' external package apart as proxies keyed by their proxy id. ResolveProxyTexture later looks for
' each proxy's source among the regular groups. A matched proxy is attached to that definition and
' counted as resolved; an unmatched one joins the unresolved list that Textures shows. Proxies are
' only matched against groups that exist when ResolveProxyTexture runs, so textures registered
' afterwards are not searched for earlier proxies.
Imports UPK.Utils.Adapters.Objects.Textures
Imports UPK.Utils.ExternalStorages
Imports UPK.Utils.Adapters
Imports UPK.Utils.GameProfiles

Namespace Repositories
Public Class TextureRepository
    Implements ITextureRepository

    ''' <summary>
    ''' Regular textures keyed by instance Id; one key can hold several definitions.
    ''' </summary>
    Private ReadOnly _uniqueTextures As Dictionary(Of String, IdentifiedTexture) = New Dictionary(Of String, IdentifiedTexture)()
    ''' <summary>
    ''' Proxy textures keyed by proxy id, so instances that share an ObjectId but point at different
    ''' sources are kept apart.
    ''' </summary>
    Private ReadOnly _uniqueProxyTextures As Dictionary(Of String, IdentifiedTexture) = New Dictionary(Of String, IdentifiedTexture)()
    Private ReadOnly _resolvedProxyTextures As New List(Of ITextureDefinition)

    Private ReadOnly _unresolvedProxies As New List(Of ITextureDefinition)

    Private ReadOnly _duplicateIdCheckMode As DuplicateIdCheckMode
    ''' <summary>
    ''' Incremented each time a proxy is added to _resolvedProxyTextures, so it equals that list's
    ''' count.
    ''' </summary>
    Private _resolvedProxyTextureCount As Integer

    Public Sub New(duplicateIdCheckMode As DuplicateIdCheckMode)
        _duplicateIdCheckMode = duplicateIdCheckMode
    End Sub

    Public ReadOnly Property IdentifiedTextures As IEnumerable(Of IdentifiedTexture) Implements ITextureRepository.IdentifiedTextures
        Get
            Return _uniqueTextures.Values
        End Get
    End Property

    ''' <summary>
    ''' Gets the textures to be displayed in the texture export UI.
    ''' </summary>
    Public ReadOnly Property Textures As IEnumerable(Of ITextureDefinition) Implements ITextureRepository.Textures
        Get
            ' A snapshot array of every regular definition plus the unresolved proxies; resolved
            ' proxies are left out here and appear in AllTextures.
            Return IdentifiedTextures.SelectMany(Function(x) x.Definitions).Concat(_unresolvedProxies).ToArray
        End Get
    End Property

    ''' <summary>
    ''' Gets all resolved textures which includes resolved proxy textures
    ''' which are embedded textures used for a texture pack. This should
    ''' be used for texture pack creation purposes.
    ''' </summary>
    Public ReadOnly Property AllTextures As IEnumerable(Of ITextureDefinition) Implements ITextureRepository.AllTextures
        Get
            Return Textures.Concat(_resolvedProxyTextures).ToArray
        End Get
    End Property

    Public ReadOnly Property ResolvedProxyTextureCount As Integer Implements ITextureRepository.ResolvedProxyTextureCount
        Get
            Return _resolvedProxyTextureCount
        End Get
    End Property

    Public ReadOnly Property ProxyTextures As IEnumerable(Of ITextureDefinition) Implements ITextureRepository.ProxyTextures
        Get
            Return _uniqueProxyTextures.Values.SelectMany(Of ITextureDefinition)(Function(x) x.Definitions).ToArray
        End Get
    End Property

    Public ReadOnly Property DuplicateIdCheckMode As DuplicateIdCheckMode Implements ITextureRepository.DuplicateIdCheckMode
        Get
            Return _duplicateIdCheckMode
        End Get
    End Property

    'This is for textures that start with the virtual texture package path
    ' Must be different than ObjectId because different instances of the same texture
    'might have the same ObjectId but have a different proxy id.
    'ObjectId:
    '   Name: Moon_AO-T2D
    'ProxyId:
    '   Name: T_WP_DQ_PlanetofMoon_D-T2D
    '   Package: Textures.Moon_AO-T2D
    Public Sub Register(package As IPackageAdapter,
                        texture As ITexture2DAdapter,
                        resolver As IExternalStorageResolver,
                        gameComponent As IGameComponent) Implements ITextureRepository.Register
        Dim instance = New TextureInstance(package, texture, gameComponent)

        ' GetStorageType loads the first mip, which is then read for its bulk data offset and
        ' released by ClearMipData.
        If instance.GetStorageType = StorageType.ExternalPackage Then
            Dim proxyId = instance.Texture.ObjectId.GetProxyId
            Dim bulkDataOffset = instance.GetFirstMip.BulkDataOnDisk.Offset
            instance.ClearMipData()
            If _uniqueProxyTextures.ContainsKey(proxyId) Then
                _uniqueProxyTextures(proxyId).AddProxyInstance(proxyId, bulkDataOffset, instance)
            Else
                _uniqueProxyTextures.Add(proxyId, New IdentifiedTexture(New TextureDefinition(proxyId, bulkDataOffset, instance)))
            End If
        Else
            If _uniqueTextures.ContainsKey(instance.Id) Then
                _uniqueTextures(instance.Id).AddInstance(instance, resolver, _duplicateIdCheckMode)
            Else
                ' The first instance of an id gets DuplicateIdCheck.None; later instances with the
                ' same id go through AddInstance with the repository's check mode.
                _uniqueTextures.Add(instance.Id, New IdentifiedTexture(New TextureDefinition(instance, DuplicateIdCheck.None)))
            End If
        End If
    End Sub

    Public Function HasTexture(key As String, format As UPixelFormat) As Boolean Implements ITextureRepository.HasTexture
        If _uniqueTextures.ContainsKey(key) Then
            ' True if any definition under the key has the given format, for example key Moon_AO
            ' with DXT1 and DXT5 entries matches either format; an unknown key gives False.
            Return _uniqueTextures(key).Definitions.Any(Function(x) x.Reference.Texture.PixelFormat = format)
        Else
            Return False
        End If
    End Function

    Public Sub RebuildIds() Implements ITextureRepository.RebuildIds
        ' Works in two passes because adding keys while enumerating _uniqueTextures would throw.
        ' Definitions are copied with ToArray before RemoveDefinition changes them.
        Dim wrongIds = New List(Of ITextureDefinition)
        For Each grouping In _uniqueTextures
            For Each instance In grouping.Value.Definitions.ToArray
                If instance.Id <> grouping.Key Then
                    grouping.Value.RemoveDefinition(instance)
                    wrongIds.Add(instance)
                End If
            Next
        Next

        For Each instance In wrongIds
            ' Dictionary.Add throws ArgumentException when the new id is already a key or two
            ' moved definitions share an id. The emptied groups remain under their old keys.
            _uniqueTextures.Add(instance.Id, New IdentifiedTexture(instance))
        Next
    End Sub

    Public Sub ResolveProxyTexture(proxy As ITextureDefinition) Implements ITextureRepository.ResolveProxyTexture
        Dim proxyId = proxy.Reference.Texture.ObjectId
        Dim resolved As Boolean = False
        ' Only groups whose lowercase object name equals the proxy's are searched, and ToArray
        ' takes a snapshot before any proxy is added.
        For Each instanceWrapper In _uniqueTextures.Values.Where(
            Function(x) x.ObjectNameLowerCase = proxyId.ObjectLowerCaseName).ToArray
            For Each instance In instanceWrapper.Definitions
                If instance.IsSourceTextureMatch(proxyId, proxy.ProxyBulkDataOffset) Then
                    instance.AddProxy(proxy)
                    _resolvedProxyTextures.Add(proxy)
                    _resolvedProxyTextureCount += 1
                    resolved = True
                    ' Both loops stop at the first match, so a proxy is attached to at most one
                    ' definition; without a match it goes to _unresolvedProxies.
                    Exit For
                End If
            Next
            If resolved Then Exit For
        Next

        If Not resolved Then
            _unresolvedProxies.Add(proxy)
        End If
    End Sub

End Class
End Namespace
