' Presents one imported DDS texture next to the package texture it targets, so the two can be
' compared. The constructor copies the package texture's size, mip count and pixel format from the
' TextureImportInfo. It then loads the DDS file, wraps each of its mips in a MipMaps.MainViewModel
' and selects the first, which loads that mip's image. Selecting another mip later loads its image
' too and raises a change notification. Disposing the view model disposes every mip view model it
' created.
Imports System.IO
Imports EVBENIA.Presentation
Imports UPK.Utils.Images

Namespace TexturePacks
    Public Class DDSViewModel
        Inherits ViewModelBase

        Private ReadOnly _dds As IDDSFile
        Private ReadOnly _key As String
        Private ReadOnly _fileInfo As FileInfo
        ''' <summary>
        ''' Filled with ToArray in the constructor, so the same mip view models are shown, selected
        ''' and disposed; a lazy query would build new ones on each enumeration.
        ''' </summary>
        Private ReadOnly _mipmaps As IEnumerable(Of MipMaps.MainViewModel)
        Private ReadOnly _isSingleMipmap As Boolean
        Private _selectedMipmap As MipMaps.MainViewModel

        Private _PixelFormat As String
        Private _TextureSizeX, _TextureSizeY As UInteger
        Private _TexturePixelFormat As String
        Private _TextureMipmapCount As Integer


        Private _ErrorMessage As String
        Private _HasError As Boolean

        Public ReadOnly Property Key As String
            Get
                Return _key
            End Get
        End Property
        Public ReadOnly Property FileName As String
            Get
                Return _fileInfo.Name
            End Get
        End Property
        Public ReadOnly Property SizeX As UInteger
            Get
                Return _dds.SizeX
            End Get
        End Property
        Public ReadOnly Property SizeY As UInteger
            Get
                Return _dds.SizeY
            End Get
        End Property
        Public ReadOnly Property PixelFormat As String
            Get
                Return _PixelFormat
            End Get
        End Property
        Public ReadOnly Property MipCount As Integer
            Get
                Return _dds.MipCount
            End Get
        End Property
        Public ReadOnly Property IsSingleMipmap As Boolean
            Get
                Return _isSingleMipmap
            End Get
        End Property


        Public ReadOnly Property TextureSizeX As UInteger
            Get
                Return _TextureSizeX
            End Get
        End Property
        Public ReadOnly Property TextureSizeY As UInteger
            Get
                Return _TextureSizeY
            End Get
        End Property
        Public ReadOnly Property TexturePixelFormat As String
            Get
                Return _TexturePixelFormat
            End Get
        End Property
        Public ReadOnly Property TextureMipmapCount As Integer
            Get
                Return _TextureMipmapCount
            End Get
        End Property

        Public ReadOnly Property ErrorMessage As String
            Get
                Return _ErrorMessage
            End Get
        End Property
        Public ReadOnly Property HasError As Boolean
            Get
                Return _HasError
            End Get
        End Property

        Public ReadOnly Property Mipmaps As IEnumerable(Of MipMaps.MainViewModel)
            Get
                Return _mipmaps
            End Get
        End Property
        Public Property SelectedMipmap As MipMaps.MainViewModel
            Get
                Return _selectedMipmap
            End Get
            Set(value As MipMaps.MainViewModel)
                ' The reference check skips reloading the image and notifying when the same mip is
                ' set again; setting Nothing clears the selection without loading anything.
                If Not ReferenceEquals(value, _selectedMipmap) Then
                    _selectedMipmap = value
                    value?.LoadImage()
                    OnPropertyChanged("SelectedMipmap")
                End If
            End Set
        End Property

        Public Sub New(key As String, textureInfo As TextureImportInfo)
            If textureInfo Is Nothing Then Throw New ArgumentNullException(NameOf(textureInfo))
            _key = key
            _fileInfo = textureInfo.DDSFileInfo
            _TextureSizeX = textureInfo.PackageTextureInfo.SizeX
            _TextureSizeY = textureInfo.PackageTextureInfo.SizeY
            _TextureMipmapCount = textureInfo.PackageTextureInfo.MipCount
            _TexturePixelFormat = textureInfo.PackageTextureInfo.PixelFormatName

            _dds = DDSFile.FromFile(_fileInfo, True)
            _PixelFormat = _dds.PixelFormatName
            ' A file with zero or one mip counts as single-mipmap, and that flag is passed to
            ' every mip view model.
            _isSingleMipmap = _dds.MipCount <= 1
            _mipmaps = _dds.Mips.Select(Function(x) New MipMaps.MainViewModel(x, _dds.PixelFormat, _isSingleMipmap, False)).ToArray()
            ' Set through the property rather than the field, so the first mip's image gets
            ' loaded; an empty mip list leaves the selection Nothing.
            SelectedMipmap = _mipmaps.FirstOrDefault()

            _ErrorMessage = textureInfo.ImportErrorMessage
            ' Any non-empty import message marks the texture as failed; Nothing and an empty
            ' string both mean no error.
            _HasError = Not String.IsNullOrEmpty(ErrorMessage)
        End Sub

        Protected Overrides Sub OnDispose()
            If _mipmaps IsNot Nothing Then
                ' Each mip view model is disposed before the base class runs its own disposal.
                _mipmaps.ToList().ForEach(Sub(x) x.Dispose())
            End If
            MyBase.OnDispose()
        End Sub

    End Class
End Namespace
