' Holds a fixed snapshot of one texture instance for the instance list. The constructor reads
' these values once and stores them in fields that the read-only properties return unchanged:
' size, pixel format, mipmap count, storage type and cache file name, plus the serialized object
' size and the storage that holds the object. The instance itself is also kept so a detail view
' can be built from it later. On dispose, that reference is dropped.
Imports UPK.Explorer.Repositories
Imports EVBENIA.Presentation
Imports UPK.Utils
Imports UPK.Utils.Adapters
Imports UPK.Utils.Adapters.Objects
Imports UPK.Utils.Adapters.Objects.Textures

Namespace Textures
Public Class InstanceViewModel
    Inherits ViewModelBase

    Private _Name As String
    Private _SizeX As Integer
    Private _SizeY As Integer
    Private _PixelFormatName As String
    Private _MipmapCount As Integer
    Private _StorageType As StorageType
    Private _TFC As String

    Private _UsesTFC As Boolean
    Private _ObjectSize As Long
    Private _ObjectStorage As String

    Private _Instance As IReadOnlyTextureInstance

#Region " Constructors & destructor "
    Public Sub New(instance As IReadOnlyTextureInstance)
        If instance Is Nothing Then Throw New ArgumentNullException("instance")

        ' This loads the first used mipmaps read-only before any texture value below is read. The
        ' returned value is discarded.
        instance.Texture.GetMipmaps(MipLoadMode.FirstUsed, AccessMode.ReadOnly, False)

        With instance
            ' The row name is the package's relative path, not a texture name. It is also the sort
            ' key of the instance list.
            _Name = .Package.RelativePathFileName
            _SizeX = .Texture.SizeX
            _SizeY = .Texture.SizeY
            _PixelFormatName = .Texture.PixelFormatName
            _MipmapCount = .Texture.MipmapCount
            _StorageType = .Texture.StorageType

            _ObjectSize = .Texture.ExportObject.SerializedData.Size
            ' The storage name comes from the package, looked up at the offset of the export's
            ' serialized data.
            _ObjectStorage = .Package.GetStorageName(.Texture.ExportObject.SerializedData.Offset)

            ' StorageType on the left is this class's property, which returns the field assigned
            ' above. If this line ran before that assignment, it would compare the field's default
            ' value.
            _UsesTFC = StorageType = StorageType.TFC
            _TFC = .Texture.TextureFileCacheName

            _Instance = instance
        End With

    End Sub
#End Region

#Region " Properties "
    Public ReadOnly Property Name As String
        Get
            Return _Name
        End Get
    End Property

    Public ReadOnly Property SizeX As Integer
        Get
            Return _SizeX
        End Get
    End Property

    Public ReadOnly Property SizeY As Integer
        Get
            Return _SizeY
        End Get
    End Property

    Public ReadOnly Property PixelFormatName As String
        Get
            Return _PixelFormatName
        End Get
    End Property

    Public ReadOnly Property MipmapCount As Integer
        Get
            Return _MipmapCount
        End Get
    End Property

    Public ReadOnly Property StorageType As StorageType
        Get
            Return _StorageType
        End Get
    End Property

    Public ReadOnly Property TFC As String
        Get
            Return _TFC
        End Get
    End Property

    Public ReadOnly Property UsesTFC As Boolean
        Get
            Return _UsesTFC
        End Get
    End Property

    Public ReadOnly Property ObjectSize As Long
        Get
            Return _ObjectSize
        End Get
    End Property

    Public ReadOnly Property ObjectStorage As String
        Get
            Return _ObjectStorage
        End Get
    End Property

    Public ReadOnly Property Instance As IReadOnlyTextureInstance
        Get
            Return _Instance
        End Get
    End Property
#End Region

#Region " ViewModelBase "
    Protected Overrides Sub OnDispose()
        ' This releases the instance reference so the view model no longer holds the texture
        ' instance.
        _Instance = Nothing

        MyBase.OnDispose()
    End Sub
#End Region

End Class
End Namespace
