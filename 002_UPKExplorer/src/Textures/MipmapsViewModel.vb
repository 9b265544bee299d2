' Presents a texture's mipmaps as a list of per-mipmap view models, one of which is selected and
' loaded on demand. Both constructors check their arguments and then call the private Initialize.
' It reads every mipmap read-only and wraps each one with its image data, the TFC name and a
' shared single-mipmap flag. Only the instance constructor supplies a TFC name. The parameterless
' Initialize must be called after construction to pick the default selection. Dispose clears the
' texture's image data and disposes each wrapper.
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports UPK.Explorer.MipMaps
Imports EVBENIA.Presentation
Imports UPK.Utils
Imports UPK.Utils.Adapters.Objects.Properties
Imports UPK.Utils.Adapters.Objects.Textures

Namespace Textures
Public Class MipmapsViewModel
   Inherits ViewModelBase

   Private _showMD5 As Boolean
   Private _resolver As ExternalStorages.IExternalStorageResolver
   Private _texture As ITexture2DAdapter
   Private _isSingleMipmap As Boolean
   Private _mipmaps As IEnumerable(Of MipMaps.MainViewModel) = Array.Empty(Of MipMaps.MainViewModel)
   Private _selectedMipmap As MipMaps.MainViewModel

   Public Sub New(instance As Explorer.Repositories.IReadOnlyTextureInstance,
                  resolver As ExternalStorages.IExternalStorageResolver,
                  showMD5 As Boolean)
      If instance Is Nothing Then Throw New ArgumentNullException(NameOf(instance))
      If resolver Is Nothing Then Throw New ArgumentNullException(NameOf(resolver))
      ' Data is loaded only when the texture declares mipmaps and none is loaded yet; with zero
      ' mipmaps Data may stay Nothing, and the ?. then passes Nothing as the TFC name.
      If instance.Texture.MipmapCount > 0 AndAlso instance.Data Is Nothing Then instance.LoadData(resolver, Explorer.Repositories.DuplicateIdCheck.None)
      Initialize(instance.Texture, instance.Data?.TFC, resolver, showMD5)
   End Sub

   Public Sub New(texture As ITexture2DAdapter,
                  resolver As ExternalStorages.IExternalStorageResolver,
                  showMD5 As Boolean)
      If texture Is Nothing Then Throw New ArgumentNullException(NameOf(texture))
      If resolver Is Nothing Then Throw New ArgumentNullException(NameOf(resolver))
      Initialize(texture, Nothing, resolver, showMD5)
   End Sub

   Private Sub Initialize(texture As ITexture2DAdapter,
                          tfcName As String,
                          resolver As ExternalStorages.IExternalStorageResolver,
                          showMD5 As Boolean)
      If texture Is Nothing Then Throw New ArgumentNullException(NameOf(texture))
      If resolver Is Nothing Then Throw New ArgumentNullException(NameOf(resolver))
      _texture = texture
      _resolver = resolver
      _showMD5 = showMD5
      If texture.MipmapCount > 0 Then
         Dim mips As IEnumerable(Of IMipmapAdapter) = Array.Empty(Of IMipmapAdapter)
         mips = texture.GetMipmaps(MipLoadMode.All, AccessMode.ReadOnly, False)
         ' The flag is computed before any wrapper is built, so every wrapper gets the same value;
         ' zero or one mipmap gives True.
         _isSingleMipmap = mips.Count <= 1
         If mips.Any Then
            Dim list As New List(Of MipMaps.MainViewModel)
            For Each item In mips
               ' Image data is fetched eagerly for every mipmap here, not when one is selected.
               Dim data As IMipmapImageData = item.GetImageData(_resolver, True)
               list.Add(New MipMaps.MainViewModel(texture, tfcName, _resolver, item, data, _isSingleMipmap, _showMD5))
            Next

            ' If GetMipmaps yields nothing, _mipmaps stays the empty array, so AreMipmapsLoaded
            ' reports False for a texture that declares mipmaps.
            _mipmaps = list
         End If
      End If

   End Sub


   Public ReadOnly Property Mipmaps As IEnumerable(Of MipMaps.MainViewModel)
      Get
         Return _mipmaps
      End Get
   End Property

   Public ReadOnly Property IsSingleMipmapLoaded As Boolean
      Get
         Return _isSingleMipmap
      End Get
   End Property

   Public ReadOnly Property MipmapCount As Integer
      Get
         Return _texture.MipmapCount
      End Get
   End Property

   Public ReadOnly Property AreMipmapsLoaded As Boolean
      Get
         ' A texture with no mipmaps counts as loaded, because there is nothing to load.
         If MipmapCount = 0 Then Return True
         Return _mipmaps.Count > 0
      End Get
   End Property

   Public Property SelectedMipmap As MipMaps.MainViewModel
      Get
         Return _selectedMipmap
      End Get
      Set(value As MipMaps.MainViewModel)
         ' The reference check stops a reload and a repeated change notification when the same
         ' item is assigned again.
         If Not ReferenceEquals(value, _selectedMipmap) Then
            If value IsNot Nothing Then
               ' Load runs before the field is set and the event is raised, so bindings only ever
               ' see a loaded item.
               value.Load()
            End If
            _selectedMipmap = value
            OnPropertyChanged()
         End If
      End Set
   End Property

   Public Sub Initialize()

      If _texture.MipmapCount > 0 Then
         ' With several mipmaps the first supported one is preferred; with exactly one, selection
         ' falls straight through to it.
         If _mipmaps.Count > 1 Then
            SelectedMipmap = _mipmaps.FirstOrDefault(Function(x) x.IsSupported)
         End If
         ' This also covers the case where no mipmap is supported: FirstOrDefault returned
         ' Nothing, so the first mipmap is used.
         If SelectedMipmap Is Nothing Then
            'Select the first one by default
            SelectedMipmap = _mipmaps.FirstOrDefault
         End If
      End If
   End Sub

   Protected Overrides Sub OnDispose()
      If _texture IsNot Nothing Then _texture.ClearImageData(_resolver, False)
      If _mipmaps IsNot Nothing Then
         ' ToList takes a snapshot, so each wrapper is disposed before the reference is dropped.
         _mipmaps.ToList.ForEach(Sub(x) x.Dispose())
         _mipmaps = Nothing
      End If
      _texture = Nothing
      _selectedMipmap = Nothing

      MyBase.OnDispose()
   End Sub


End Class
End Namespace
