Imports System.Collections.Generic
Imports UPK.Explorer.Utils
Imports EVBENIA.Presentation
Imports UPK.Utils.Adapters
Imports UPK.Utils.Adapters.Objects.Textures

Namespace Textures
''' <summary>
''' Exposes one texture's stored properties, serialized offsets, storage name and cached-mip details
''' for display. The storage name and property count are fixed at construction.
''' </summary>
Public Class PropertiesViewModel
   Inherits ViewModelBase

   Private _values As IEnumerable(Of PropertyViewModel)
   Private _texture As ITexture2DAdapter

#Region " Special "

   Private ReadOnly _objectStorage As String
   Private ReadOnly _count As Integer


#End Region

   Public Sub New(texture As ITexture2DAdapter,
                  package As IPackageAdapter)

      If texture Is Nothing Then Throw New ArgumentNullException(NameOf(texture))
      If package Is Nothing Then Throw New ArgumentNullException(NameOf(package))
      _texture = texture
      ' Materialized once, so Values, Count and OnDispose all see the same instances. The query is
      ' not re-run, so no fresh view models are created on each enumeration.
      _values = (From x In texture.ObjectProperties
                 Select New PropertyViewModel(x)).ToArray

      ' The storage name is resolved once from the start offset of the serialized data. It does
      ' not change afterwards, and the package is not kept.
      _objectStorage = package.GetStorageName(texture.ExportObject.SerializedData.Offset)
      _count = _values.Count
   End Sub

   Public ReadOnly Property IsDevelopmentMode As Boolean
      Get
         ' Read on each access, so it follows later changes to Workspace.Mode.
         Return Workspace.Mode = Utils.Mode.Development
      End Get
   End Property

   Public ReadOnly Property Id As String
      Get
         Return _texture.Id
      End Get
   End Property

   Public ReadOnly Property Name As String
      Get
         Return _texture.ObjectName
      End Get
   End Property
   Public ReadOnly Property GroupName As String
      Get
         Return _texture.GroupName
      End Get
   End Property

   Public ReadOnly Property RootGroupName As String
      Get
         Return _texture.RootGroupName
      End Get
   End Property


   ''' <summary>
   ''' Offsets and size describe the texture's serialized data within the package file.
   ''' </summary>
   Public ReadOnly Property StartOffset As Long
      Get
         Return _texture.ExportObject.SerializedData.Offset
      End Get
   End Property

   Public ReadOnly Property EndOffset As Long
      Get
         Return _texture.ExportObject.SerializedData.EndOffset
      End Get
   End Property

   Public ReadOnly Property Size As Long
      Get
         Return _texture.ExportObject.SerializedData.Size
      End Get
   End Property

   Public ReadOnly Property ObjectStorage As String
      Get
         Return _objectStorage
      End Get
   End Property

   Public ReadOnly Property Values As IEnumerable(Of PropertyViewModel)
      Get
         Return _values
      End Get
   End Property

   Public ReadOnly Property Count As Integer
      Get
         Return _count
      End Get
   End Property

   ''' <summary>
   ''' Gets a value indicating whether this texture has SourceArt.
   ''' </summary>
   ''' <value><c>true</c> if this texture has SourceArt; otherwise, <c>false</c>.</value>
   ''' <remarks>This property mimic the behaviour of the Unreal Engine.</remarks>
   Public ReadOnly Property HasSourceArt As Boolean
      Get
         Return _texture.Header.HasSourceArt
      End Get
   End Property


   ''' <summary>
   ''' Gets the LocalData size of this texture's SourceArt.
   ''' </summary>
   ''' <value>The size of the data stored in Package file for this texture's SourceArt.</value>
   ''' <remarks>
   ''' Some Textures data is stored in an external file and can't be resolved without Unreal Engine, 
   ''' this property gives access to the size of the data stored in the local package file.
   ''' </remarks>
   ''' 
   Public ReadOnly Property SourceArtLocalDataSize As Long
      Get
         Return _texture.Header.SourceArtLocalDataSize
      End Get
   End Property
   ''' <summary>
   ''' Indicates whether this texture has TFC guid info in Pre-Cook mode.
   ''' </summary>
   ''' <value><c>true</c> if this instance has TFCguid; otherwise, <c>false</c>.</value>
   Public ReadOnly Property HasTFCGuid As Boolean
      Get
         ' This reads ExtraData without a null check, so it expects ExtraData to be present.
         Return _texture.ExtraData.HasTFCGuid
      End Get
   End Property

   ''' <summary>
   ''' Gets the TFC guid of the associated TexturePackage file.
   ''' </summary>
   ''' <remarks>This property appears ONLY with Pre-Cooked Packages.</remarks>
   Public ReadOnly Property TFCguid As String
      Get
         Return _texture.ExtraData.TFCguid
      End Get
   End Property

   ''' <summary>
   ''' Indicates whether this texture has SourceFilePath
   ''' </summary>
   ''' <value><c>true</c> if this texture has SourceFilePath; otherwise, <c>false</c>.</value>
   ''' <remarks>This property mimic the behaviour of the Unreal Engine.</remarks>
   Public ReadOnly Property HasSourceFilePath As Boolean
      Get
         Return _texture.Header.HasSourceFilePath
      End Get
   End Property

   ''' <summary>
   ''' Gets the source file path for this texture.
   ''' </summary>
   ''' <value>The source file path for this texture.</value>
   ''' <remarks>This property mimic the behaviour of the Unreal Engine.</remarks>
   Public ReadOnly Property HeaderSourceFilePath As String
      Get
         Return _texture.Header.SourceFilePath
      End Get
   End Property

   ''' <summary>
   ''' Gets a value indicating whether this texture has extra-mipmaps.
   ''' </summary>
   ''' <value><c>true</c> if this texture has extra-mipmaps; otherwise, <c>false</c>.</value>
   Public ReadOnly Property HasExtraMips As Boolean
      Get
         ' Reports False when ExtraData or its Mips is missing.
         Return If(_texture.ExtraData?.Mips?.HasExtraMips, False)
      End Get
   End Property


#Region " Cached-PVRTC "

   ''' <summary>
   ''' Indicates whether this texture has cached-pvrtc mipmaps.
   ''' </summary>
   ''' <value><c>true</c> if this texture has cached-pvrtc mipmaps; otherwise, <c>false</c>.</value>
   Public ReadOnly Property HasCachedPVRTCMips As Boolean
      Get
         Return If(_texture.ExtraData?.Mips?.HasCachedPVRTCMips, False)
      End Get
   End Property

   ''' <summary>
   ''' Gets the cached-Pvrtc-miptmaps count stored in this texture file.
   ''' </summary>
   ''' <value>The cached-Pvrtc-miptmaps stored in this texture file.</value>
   Public ReadOnly Property CachedPVRTCMipsCount As Integer
      Get
         ' When ExtraData or Mips is missing this returns zero, the same as an empty cache.
         Return If(_texture.ExtraData?.Mips?.CachedPVRTCMipsCount, 0)
      End Get
   End Property

   ''' <summary>
   ''' Gets the file size of all cached-pvrtc mipmaps stored in this texture file.
   ''' </summary>
   ''' <value>The file size of all cached-pvrtc mipmaps stored in this file.</value>
   Public ReadOnly Property CachedPVRTCMipsLocalDatasize As Long
      Get
         ' Zero when ExtraData or Mips is missing.
         Return If(_texture.ExtraData?.Mips?.CachedPVRTCMipsLocalDatasize, 0L)
      End Get
   End Property


#End Region

#Region " Cached-FlashMips "

   ''' <summary>
   ''' Indicates whether this texture has cached-flash-mipmaps.
   ''' </summary>
   ''' <value><c>true</c> if this texture has cached-flash-mipmaps; otherwise, <c>false</c>.</value>
   Public ReadOnly Property HasCachedFlashMips As Boolean
      Get
         Return If(_texture.ExtraData?.Mips?.HasCachedFlashMips, False)
      End Get
   End Property


   ''' <summary>
   ''' Gets the max resolution of cached-flash-mipmaps stored in this texture file.
   ''' </summary>
   ''' <value>The max resolution of cached-flash-mipmaps stored in this texture file.</value>
   Public ReadOnly Property CachedFlagMipsMaxResolution As Integer
      Get
         ' Zero when ExtraData or Mips is missing.
         Return If(_texture.ExtraData?.Mips?.CachedFlagMipsMaxResolution, 0)
      End Get
   End Property

#End Region

#Region " Cached ATITC"

   ''' <summary>
   ''' Gets the cached-Atitc-miptmaps count stored in this texture file.
   ''' </summary>
   ''' <value>The cached-Atitc-miptmaps stored in this texture file.</value>
   Public ReadOnly Property CachedATITMipsCount As Integer
      Get
         Return If(_texture.ExtraData?.Mips?.CachedATITMipsCount, 0)
      End Get
   End Property
   ''' <summary>
   ''' Gets the file size of all cached-ATITC mipmaps stored in this texture file.
   ''' </summary>
   ''' <value>The file size of all cached-ATITC mipmaps stored in this file.</value>
   Public ReadOnly Property CachedATITMipsLocalDatasize As Long
      Get
         Return If(_texture.ExtraData?.Mips?.CachedATITMipsLocalDatasize, 0L)
      End Get
   End Property

   ''' <summary>
   ''' Zero when ExtraData or Mips is missing.
   ''' </summary>
   Public ReadOnly Property CachedFlashMipLocalDataSize As Long
      Get
         Return If(_texture.ExtraData?.Mips?.CachedFlashMipLocalDataSize, 0L)
      End Get
   End Property

#End Region

#Region " Cached-Etc "

   ''' <summary>
   ''' Indicates whether this texture has cached-etc mipmaps.
   ''' </summary>
   ''' <value><c>true</c> if this texture has cached-etc mipmaps; otherwise, <c>false</c>.</value>
   Public ReadOnly Property HasCachedETCMips As Boolean
      Get
         Return If(_texture.ExtraData?.Mips?.HasCachedETCMips, False)
      End Get
   End Property

   ''' <summary>
   ''' Gets the cached-Etc-miptmaps count stored in this texture file.
   ''' </summary>
   ''' <value>The cached-Etc-miptmaps stored in this texture file.</value>
   Public ReadOnly Property CachedETCMipsCount As Integer
      Get
         Return If(_texture.ExtraData?.Mips?.CachedETCMipsCount, 0)
      End Get
   End Property

   ''' <summary>
   ''' Gets the file size of all cached-etc mipmaps stored in this texture file.
   ''' </summary>
   ''' <value>The file size of all cached-etc mipmaps stored in this file.</value>
   Public ReadOnly Property CachedETCMipsLocalDatasize As Long
      Get
         Return If(_texture.ExtraData?.Mips?.CachedETCMipsLocalDatasize, 0L)
      End Get
   End Property

#End Region

   ''' <summary>
   ''' Disposes the property view models this instance created and drops the texture reference.
   ''' </summary>
   Protected Overrides Sub OnDispose()
      If _values IsNot Nothing Then
         _values.ToList.ForEach(Sub(x) x.Dispose())
         _values = Nothing
      End If
      _texture = Nothing
      MyBase.OnDispose()

   End Sub


End Class
End Namespace
