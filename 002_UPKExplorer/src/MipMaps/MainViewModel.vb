' Holds one mipmap image for display. It takes the mip's dimensions, pixel format, encoding
' profile and raw bytes either from a DDS file mip or from a package texture's mipmap adapter.
' When the base class asks for a bitmap, GetImage passes these values to TextureConverter. The
' full-resolution and alpha options live in shared fields, so every instance sees the same
' setting, and changing either one reloads the current instance. Load compares the resolution mode
' of the last rendered bitmap with the shared flag to choose between a full reload and a plain
' image load. In development mode the package constructor also exposes an MD5, a source
' description and derived data dimensions.
Imports UPK.Explorer.Utils
Imports UPK.Utils
Imports UPK.Utils.Adapters.Objects.Textures
Imports UPK.Utils.Compressions
Imports UPK.Utils.Core
Imports UPK.Utils.ExternalStorages
Imports UPK.Utils.GameProfiles
Imports UPK.Utils.Images
Imports UPK.Utils.Images.Converters
Imports UPK.Utils.PackageProfiles

Namespace MipMaps
    Public Class MainViewModel
        Inherits UPK.Explorer.Images.MainViewModelBase

        Private ReadOnly _sizeX As UInt32

        Private ReadOnly _sizeY As UInt32

        ''' <summary>
        ''' The last-mip size and the sub-mip index go to TextureConverter.GetBitmap alongside the
        ''' logical size; the DDS constructor sets them to the mip's own size and index 0.
        ''' </summary>
        Private ReadOnly _lastMipSizeX As UInt32

        Private ReadOnly _lastMipSizeY As UInt32

        Private ReadOnly _subMipIndex As Int32

        ''' <summary>
        ''' The dimensions of the stored bytes can differ from SizeX/SizeY only when the package
        ''' constructor derives them for Xbox 360 data in development mode; GetImage and GetDDSData
        ''' still use _sizeX/_sizeY.
        ''' </summary>
        Private ReadOnly _dataSizeX As UInt32

        Private ReadOnly _dataSizeY As UInt32

        Private ReadOnly _pixelFormat As UPixelFormat

        Private ReadOnly _hasAlphaChannel As Boolean

        Private ReadOnly _encodingProfile As ITextureEncodingProfile

        Private ReadOnly _hasCode As String

        Private ReadOnly _isSingleMipMap As Boolean

        Private ReadOnly _hasError As Boolean

        ''' <summary>
        ''' These fields are shared across all instances, so the user's choice carries over to every
        ''' other mipmap view; the instance property setters write here.
        ''' </summary>
        Private Shared _showFullResData As Boolean

        Private Shared _showAlphaChannel As Boolean

        ''' <summary>
        ''' Records the full-resolution flag used for the last rendered bitmap, so Load can tell
        ''' whether the cached image matches the current shared setting.
        ''' </summary>
        Private _isFullResDataLoaded As Boolean

        Private _imageData As Byte()

        Private ReadOnly _storageName As String

        ''' <summary>
        ''' Alpha is shown by default, while full-resolution data starts as False.
        ''' </summary>
        Shared Sub New()
            _showAlphaChannel = True
        End Sub

        ''' <summary>
        ''' Wraps a mip read from a DDS file, which has no sub-mips, so the last-mip size equals the
        ''' mip's own size and the PC default encoding profile is assumed; a null mip throws.
        ''' </summary>
        Public Sub New(ByVal mip As IDDSFileMip, ByVal pixelFormat As UPixelFormat, ByVal isSingleMipMap As Boolean, ByVal showMD5 As Boolean)
            If mip Is Nothing Then Throw New InvalidOperationException("mip")
            Me._sizeX = mip.SizeX
            Me._sizeY = mip.SizeY
            Me._lastMipSizeX = mip.SizeX
            Me._lastMipSizeY = mip.SizeY
            Me._subMipIndex = 0
            Me._dataSizeX = mip.SizeX
            Me._dataSizeY = mip.SizeY
            Me._imageData = mip.RawImageData
            ' The checksum is computed only when it is requested and the workspace is in
            ' development mode.
            If showMD5 AndAlso Workspace.Mode = Mode.Development Then
                Me._ShowMD5 = True
                Me._MD5 = UPK.Utils.MD5.GetChecksumHexString(mip.RawImageData)
            End If
            Me._pixelFormat = pixelFormat
            Me._hasAlphaChannel = Me._pixelFormat.GetHasAlphaChannel()
            Me._isSingleMipMap = isSingleMipMap
            Me._encodingProfile = TextureEncodingProfile.CreateDefaultPC()

            MyBase.IsSupported = True
            MyBase.IsEmpty = False
        End Sub

        ''' <summary>
        ''' Wraps a mipmap of a package texture. tfcName labels the storage when the bulk data lives
        ''' in an external file, and resolver is used only for the development-mode checksum.
        ''' </summary>
        Public Sub New(ByVal texture As ITexture2DAdapter, ByVal tfcName As String, ByVal resolver As IExternalStorageResolver, ByVal value As IMipmapAdapter, ByVal imageData As IMipmapImageData, ByVal isSingleMipMap As Boolean, ByVal showMD5 As Boolean)
            If texture Is Nothing Then Throw New ArgumentNullException("texture")
            If value Is Nothing Then Throw New ArgumentNullException("value")
            Me._sizeX = value.SizeX
            Me._sizeY = value.SizeY
            Me._lastMipSizeX = value.LastMipSizeX
            Me._lastMipSizeY = value.LastMipSizeY
            Me._subMipIndex = value.SubMipIndex
            Me._dataSizeX = Me._sizeX
            Me._dataSizeY = Me._sizeY
            ' Data size starts equal to the logical size. Only in development mode, with data
            ' present and the Xbox 360 encoding profile, does the converter derive the actual data
            ' dimensions from the bytes.
            If Workspace.Mode = Mode.Development Then

                If imageData.Data Is Nothing = False AndAlso texture.EncodingProfile.Platform = Platforms.XBox360 Then
                    Dim coords = PixelFormatInfo.Create(texture.PixelFormat).CreateConverter(texture.EncodingProfile).GetDataSizeXY(Me._sizeX, Me._sizeY, imageData.Data)
                    Me._dataSizeX = CUInt(coords.X)
                    Me._dataSizeY = CUInt(coords.Y)
                    Me._ShowDataSizeXY = True
                End If

            Else
                ' Outside development mode, the shared full-resolution option is forced off for
                ' every mipmap view, not just this one.
                MainViewModel._showFullResData = False
            End If

            Me._imageData = imageData.Data
            Me._pixelFormat = texture.PixelFormat
            Me._hasAlphaChannel = Me._pixelFormat.GetHasAlphaChannel()
            Me._isSingleMipMap = isSingleMipMap

            MyBase.IsSupported = True
            ' The status is resolved in order: an empty non-submip is shown as empty with no
            ' error; otherwise a loading error wins, then external TFC data is marked supported,
            ' then an unsupported size disables the image with a message. Because of this order, a
            ' TFC mipmap with an unsupported size still counts as supported.
            If value.IsEmpty AndAlso value.IsSubmip = False Then
                MyBase.IsEmpty = True
                MyBase.IsSupported = False
                MyBase.ErrorMessage = Nothing
            Else
                If imageData.HasLoadingError Then
                    MyBase.IsSupported = False
                    MyBase.ErrorMessage = imageData.LoadingErrorMessage
                ElseIf value.StorageType = BulkDataStorageType.ExternalFile AndAlso texture.StorageType = UPK.Utils.Adapters.Objects.Textures.StorageType.TFC Then
                    MyBase.IsSupported = True
                    MyBase.IsEmpty = False
                ElseIf Not value.IsSupportedSize Then
                    MyBase.IsSupported = False
                    MyBase.IsEmpty = False
                    MyBase.ErrorMessage = $"Unsupported mipmap size {value.SizeX}x{value.SizeY}. No further mipmaps loaded"
                End If
            End If

            ' The storage label is built in steps: the local name by default, the TFC name for
            ' external data, then a " (flag)" suffix when the data is compressed, and finally a
            ' sub-mip replaces it outright and drops any suffix.
            Me._storageName = UPK.Utils.UConstants.LocalStorageName

            If value.StorageType = BulkDataStorageType.ExternalFile Then Me._storageName = tfcName

            If value.CompressionFlag <> CompressionFlag.None Then
                Me._storageName &= $" ({value.CompressionFlag})"
            End If
            If value.IsSubmip Then Me._storageName = UConstants.SubmipStorageName
            ' This runs after the status logic, so BC5 and unsupported formats end up unsupported
            ' whatever the earlier branches decided.
            If texture.PixelFormat = UPixelFormat.PF_BC5 OrElse texture.PixelFormat = UPixelFormat.NotSupported Then
                MyBase.IsSupported = False
            End If

            If Workspace.Mode = Mode.Development Then
                If showMD5 Then
                    Me._ShowMD5 = True
                    Me._MD5 = value.GetImageDataChecksum(resolver, False, Nothing)

                End If
                Me._ShowSource = True
                Me._Source = value.ByteBulkData.ToString()
            End If
            Me._encodingProfile = texture.EncodingProfile
        End Sub

        Public ReadOnly Property SizeX As UInt32
            Get
                Return Me._sizeX
            End Get
        End Property

        Public ReadOnly Property SizeY As UInt32
            Get
                Return Me._sizeY
            End Get
        End Property

        Public ReadOnly Property DataSizeX As UInt32
            Get
                Return Me._dataSizeX
            End Get
        End Property

        Public ReadOnly Property DataSizeY As UInt32
            Get
                Return Me._dataSizeY
            End Get
        End Property

        Public ReadOnly Property IsSingleMipMap As Boolean
            Get
                Return Me._isSingleMipMap
            End Get
        End Property

        Public ReadOnly Property StorageName As String
            Get
                Return Me._storageName
            End Get
        End Property

        ''' <summary>
        ''' False when the storage name is null or empty, as in the DDS constructor, which never
        ''' assigns it.
        ''' </summary>
        Public ReadOnly Property HasStorage As Boolean
            Get
                Return Not String.IsNullOrEmpty(Me._storageName)
            End Get
        End Property

        Private _ShowMD5 As Boolean

        Public ReadOnly Property ShowMD5 As Boolean
            Get
                Return Me._ShowMD5
            End Get
        End Property

        Private _MD5 As String

        Public ReadOnly Property MD5 As String
            Get
                Return Me._MD5
            End Get
        End Property

        Private _ShowDataSizeXY As Boolean

        Public ReadOnly Property ShowDataSizeXY As Boolean
            Get
                Return Me._ShowDataSizeXY
            End Get
        End Property

        Private _ShowSource As Boolean

        Public ReadOnly Property ShowSource As Boolean
            Get
                Return Me._ShowSource
            End Get
        End Property

        Private _Source As String

        Public ReadOnly Property Source As String
            Get
                Return Me._Source
            End Get
        End Property

        ''' <summary>
        ''' The setter writes the shared flag and reloads only this instance; other instances pick
        ''' up the change on their next Load through the _isFullResDataLoaded check.
        ''' </summary>
        Public Property ShowFullResData As Boolean
            Get
                Return MainViewModel._showFullResData
            End Get

            Set

                If value <> MainViewModel._showFullResData Then
                    MainViewModel._showFullResData = value
                    Me.Reload()
                    MyBase.OnPropertyChanged("ShowFullResData")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Load does not compare this flag, so other instances are not forced to reload when it
        ''' changes.
        ''' </summary>
        Public Property ShowAlphaChannel As Boolean
            Get
                Return MainViewModel._showAlphaChannel
            End Get

            Set

                If value <> MainViewModel._showAlphaChannel Then
                    MainViewModel._showAlphaChannel = value
                    Me.Reload()
                    MyBase.OnPropertyChanged("ShowAlphaChannel")
                End If
            End Set
        End Property

        Public ReadOnly Property HasAlphaChannel As Boolean
            Get
                Return Me._hasAlphaChannel
            End Get
        End Property

        ''' <summary>
        ''' Reloads when the last bitmap was rendered with a different full-resolution setting than
        ''' the current shared one; otherwise it defers to the base LoadImage.
        ''' </summary>
        Public Overloads Sub Load()
            If Me._isFullResDataLoaded <> MainViewModel._showFullResData Then
                Me.Reload()
            Else
                MyBase.LoadImage()
            End If
        End Sub

        ''' <summary>
        ''' Drops the raw bytes, so GetImage and GetDDSData return Nothing afterwards.
        ''' </summary>
        Protected Overloads Overrides Sub OnDispose()
            Me._imageData = Nothing
            MyBase.OnDispose()
        End Sub

        ''' <summary>
        ''' Returns Nothing when there is no image data, for example after dispose; otherwise it
        ''' renders with the shared options and records which resolution mode was used.
        ''' </summary>
        Protected Overloads Overrides Function GetImage() As System.Windows.Media.Imaging.BitmapImage
            Dim bitmap As System.Windows.Media.Imaging.BitmapImage = Nothing
            If Me._imageData IsNot Nothing Then
                bitmap = TextureConverter.GetBitmap(Me._sizeX, Me._sizeY, Me._lastMipSizeX,
                                                    Me._lastMipSizeY, Me._subMipIndex, Me._pixelFormat,
                                                    Me._encodingProfile, Me._imageData, MainViewModel._showFullResData, MainViewModel._showAlphaChannel)
                Me._isFullResDataLoaded = MainViewModel._showFullResData
            End If
            Return bitmap
        End Function

        ''' <summary>
        ''' Wraps the raw bytes as DDS file data; returns Nothing for BC5 or when there is no data.
        ''' </summary>
        Private Function GetDDSData() As Byte()
            Dim dds As Byte() = Nothing
            If Me._imageData IsNot Nothing AndAlso Me._pixelFormat <> UPixelFormat.PF_BC5 Then
                dds = DXT.CreateDDS(Me._sizeX, Me._sizeY, Me._pixelFormat, Me._encodingProfile, Me._imageData)
            End If
            Return dds
        End Function
    End Class

End Namespace
