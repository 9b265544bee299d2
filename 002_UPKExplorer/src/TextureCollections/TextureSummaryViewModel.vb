' Wraps one texture definition for a texture list. The constructor copies the definition's id,
' texture, texture data and storage name into fields and creates a TextureExporter for its
' reference. Most properties read straight from those cached objects, several of them to implement
' IFilteredTexture. The exporter's Exported event is forwarded as a CanExport change notification.
' OnDispose detaches that handler and drops the references, after which the pass-through
' properties must not be read.
Imports System
Imports UPK.Explorer.Repositories
Imports UPK.Explorer.Textures
Imports UPK.Explorer.Utils
Imports EVBENIA.Presentation
Imports UPK.Utils.Adapters.Objects.Textures
Imports UPK.Utils.ExternalStorages
Imports UPK.Utils.GameProfiles

Namespace TextureCollections
    Public Class TextureSummaryViewModel
        Inherits ViewModelBase
        Implements IFilteredTexture

        ''' <summary>
        ''' Together with _tfc, this is copied at construction and stays readable after disposal,
        ''' unlike the cleared fields.
        ''' </summary>
        Private ReadOnly _id As String

        Private ReadOnly _gameComponent As IGameComponent

        Private ReadOnly _tfc As String
        Private _definition As IReadOnlyTextureDefinition
        Private _texture As ITexture2DAdapter
        Private _textureData As ITextureData
        Private _exporter As TextureExporter

        Public Sub New(definition As IReadOnlyTextureDefinition, gameComponent As IGameComponent)
            If definition Is Nothing Then Throw New ArgumentNullException(NameOf(definition))
            If gameComponent Is Nothing Then Throw New ArgumentNullException(NameOf(gameComponent))

            _id = definition.Id
            _definition = definition
            ' Texture and data are taken from definition.Reference once; later changes to that
            ' Reference are not seen here.
            _texture = definition.Reference.Texture
            _gameComponent = gameComponent
            _textureData = definition.Reference.Data
            ' GetStorageName is evaluated once, and TFC returns this cached value.
            _tfc = definition.GetStorageName()
            _exporter = New TextureExporter(definition.Reference, gameComponent)

            ' The handler is attached here and removed in OnDispose. Until then, the exporter
            ' holds a reference to this view model.
            AddHandler _exporter.Exported, AddressOf OnExported
        End Sub

        Public ReadOnly Property Id As String
            Get
                Return _id
            End Get
        End Property

        Public ReadOnly Property IsMissingStorage As Boolean Implements IFilteredTexture.IsMissingStorage
            Get
                Return _textureData.IsMissingTFC
            End Get
        End Property

        Public ReadOnly Property IsMainGame As Boolean Implements IFilteredTexture.IsMainGame
            Get
                Return _textureData.IsMainGame
            End Get
        End Property

        Public ReadOnly Property PixelFormat As UPixelFormat Implements IFilteredTexture.PixelFormat
            Get
                Return _texture.PixelFormat
            End Get
        End Property

        Public ReadOnly Property PixelFormatName As String Implements IFilteredTexture.PixelFormatName
            Get
                Return _texture.PixelFormatName
            End Get
        End Property

        Public ReadOnly Property TextureType As TextureType Implements IFilteredTexture.TextureType
            Get
                Return _textureData.TextureType
            End Get
        End Property

        Public ReadOnly Property TFC As String Implements IFilteredTexture.TFC
            Get
                Return _tfc
            End Get
        End Property

        ''' <summary>
        ''' Not cached: it reads the exporter on every call, and bindings re-read it when OnExported
        ''' raises the change.
        ''' </summary>
        Public ReadOnly Property CanExport As Boolean
            Get
                Return _exporter.CanExport
            End Get
        End Property

        Public ReadOnly Property HasError As Boolean
            Get
                Return _textureData.HasError
            End Get
        End Property

        Public ReadOnly Property HasWarning As Boolean
            Get
                Return _textureData.HasWarning
            End Get
        End Property

        Public ReadOnly Property IsSupported As Boolean
            Get
                Return _textureData.IsSupported
            End Get
        End Property

        Public ReadOnly Property Definition As IReadOnlyTextureDefinition
            Get
                Return _definition
            End Get
        End Property

        Public ReadOnly Property GameComponent As IGameComponent
            Get
                Return _gameComponent
            End Get
        End Property

        Public ReadOnly Property Exporter As TextureExporter
            Get
                Return _exporter
            End Get
        End Property

        ''' <summary>
        ''' The resolver is passed through to the exporter on each call; it is not stored here.
        ''' </summary>
        Public Sub ExportDDS(resolver As IExternalStorageResolver)
            _exporter.ExportDDS(resolver)
        End Sub

        Protected Overrides Sub OnDispose()
            ' The Nothing check makes a second OnDispose call skip handler removal.
            If _exporter IsNot Nothing Then
                RemoveHandler _exporter.Exported, AddressOf OnExported
                _exporter = Nothing
            End If

            _textureData = Nothing
            _texture = Nothing
            _definition = Nothing

            ' The base cleanup runs last, after this class has released its own references.
            MyBase.OnDispose()
        End Sub

        Private Sub OnExported(sender As Object, e As EventArgs)
            ' No value of its own changes here; it only tells bindings to re-read CanExport from
            ' the exporter.
            OnPropertyChanged(NameOf(CanExport))
        End Sub
    End Class
End Namespace
