' Backs the detail pane for one texture definition. At construction it captures the texture,
' package, data and a storage label, then builds a list of lazily created tabs and a Save command
' that exports DDS in the background. Only the mipmaps tab exists in standard mode; its view model
' is built up front and filled by Initialize. The selected tab index is shared, so the next
' texture opened starts on the same tab when it has one.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media.Media3D
Imports UPK.Explorer.Repositories
Imports UPK.Explorer.Utils
Imports EVBENIA.Presentation
Imports EVBENIA.Presentation.Dialogs
Imports UPK.Utils.Adapters
Imports UPK.Utils.Adapters.Objects.Properties
Imports UPK.Utils.Adapters.Objects.Textures
Imports UPK.Utils.Compressions
Imports UPK.Utils.ExternalStorages
Imports UPK.Utils.GameProfiles

Namespace Textures
Public Class MainViewModel
    Inherits ViewModelBase

    Private ReadOnly _id As String
    Private ReadOnly _gameComponent As IGameComponent
    Private ReadOnly _tfc As String
    Private ReadOnly _storageName As String
    Private ReadOnly _mipmapCount As Integer

    Private _texture As ITexture2DAdapter
    Private _textureData As ITextureData
    Private _exporter As TextureExporter
    Private _resolver As IExternalStorageResolver
    Private _package As IPackageAdapter

    Private _mipmaps As MipmapsViewModel
    Private _tabItems As New List(Of LazyTabItemViewModel)
    Private _selectedTabItem As LazyTabItemViewModel

    ''' <summary>
    ''' This index is shared by every MainViewModel. The tab picked for one texture is therefore
    ''' tried first when the next one is built, and the SelectedTabItem setter keeps it current.
    ''' </summary>
    Private Shared _selectedTabIndex As Integer = 0
    Private _isInitialized As Boolean

#Region " Constructors & destructor "
    Public Sub New(definition As IReadOnlyTextureDefinition, resolver As IExternalStorageResolver, gameComponent As IGameComponent, exporter As TextureExporter)
        If definition Is Nothing Then Throw New ArgumentNullException("definition")
        If gameComponent Is Nothing Then Throw New ArgumentNullException("gameComponent")
        If exporter Is Nothing Then Throw New ArgumentNullException("exporter")
        If resolver Is Nothing Then Throw New ArgumentNullException("resolver")

        _id = definition.Id
        _exporter = exporter
        _texture = definition.Reference.Texture
        _package = definition.Reference.Package
        _resolver = resolver
        _gameComponent = gameComponent

        _textureData = definition.Reference.Data

        _storageName = _textureData.TFC
        _tfc = definition.GetStorageName

        ' The label starts from the data's TFC value. A compression flag on the first used mipmap
        ' is appended in parentheses, so a TFC of A with flag B reads "A (B)". No suffix is added
        ' when the flag is None or there is no first used mipmap.
        If _textureData.FirstUsedMipmap IsNot Nothing Then
            If _textureData.FirstUsedMipmap.CompressionFlag <> CompressionFlag.None Then
                _storageName &= String.Format(" ({0})", _textureData.FirstUsedMipmap.CompressionFlag)
            End If
        End If

        ' The third argument is True only for Cubemap textures.
        _mipmaps = New MipmapsViewModel(definition.Reference, resolver, (_textureData.TextureType = TextureType.Cubemap))

        ' This factory returns the MipmapsViewModel built above rather than a new one. Initialize
        ' and OnDispose therefore act on that same object.
        _tabItems.Add(New LazyTabItemViewModel(String.Format("Mipmaps: {0}", _mipmaps.MipmapCount), Function() _mipmaps))

        ' This relies on the Mode enum's ordering, so any mode at or above Extended adds the extra
        ' tabs. Their header counts are read now; their view models are created only inside the
        ' factories.
        If Workspace.Mode >= Mode.Extended Then
            _tabItems.Add(New LazyTabItemViewModel(String.Format("Properties: {0}", definition.Reference.Texture.ObjectProperties.Count), Function() New PropertiesViewModel(definition.Reference.Texture, definition.Reference.Package)))
            _tabItems.Add(New LazyTabItemViewModel(String.Format("Instances: {0}", definition.Instances.Count), Function() New InstanceCollectionViewModel(definition.Instances, resolver, gameComponent.Game)))
            If definition.Proxies.Any Then
                _tabItems.Add(New LazyTabItemViewModel(String.Format("Ext. package users: {0}", definition.Proxies.Count), Function() New InstanceCollectionViewModel(definition.Proxies, resolver, gameComponent.Game)))
            End If
        End If

        ' The shared index is restored when it is in range; otherwise the first tab is chosen. For
        ' example, index 3 from a texture that had a proxies tab meets a texture with three tabs:
        ' 3 is not less than 3, so the first tab is selected and the setter resets the shared
        ' index to 0.
        If _tabItems.Count > _selectedTabIndex Then
            SelectedTabItem = _tabItems(_selectedTabIndex)
        End If

        If SelectedTabItem Is Nothing Then
            SelectedTabItem = _tabItems.FirstOrDefault
        End If

        _SaveCommand = New AsyncRelayCommand(AddressOf SaveCommandExecuteAsync, AddressOf SaveCommandExecuteCanExecute)
    End Sub
#End Region

#Region " Properties "
    Public ReadOnly Property IsStandardMode As Boolean
        Get
            Return Workspace.Mode = Mode.Standard
        End Get
    End Property

    Public ReadOnly Property TabItems As IEnumerable(Of LazyTabItemViewModel)
        Get
            Return _tabItems
        End Get
    End Property

    Public Property SelectedTabItem As LazyTabItemViewModel
        Get
            Return _selectedTabItem
        End Get
        Set(ByVal value As LazyTabItemViewModel)
            ' Setting the same item again raises no change notification.
            If Not ReferenceEquals(value, _selectedTabItem) Then
                _selectedTabItem = value

                If value Is Nothing Then
                    _selectedTabIndex = 0
                Else
                    _selectedTabIndex = _tabItems.IndexOf(_selectedTabItem)
                End If

                OnPropertyChanged("SelectedTabItem")
            End If
        End Set
    End Property

    Public ReadOnly Property Name As String
        Get
            Return _id
        End Get
    End Property

    Public ReadOnly Property SizeX As Integer
        Get
            Return _texture.SizeX
        End Get
    End Property

    Public ReadOnly Property SizeY As Integer
        Get
            Return _texture.SizeY
        End Get
    End Property

    Public ReadOnly Property PixelFormatName As String
        Get
            Return _texture.PixelFormatName
        End Get
    End Property

    Public ReadOnly Property StorageName As String
        Get
            Return _storageName
        End Get
    End Property
#End Region

#Region " RelayCommand "
    Private _SaveCommand As ICommand
    Public ReadOnly Property SaveCommand As ICommand
        Get
            Return _SaveCommand
        End Get
    End Property

    ''' <summary>
    ''' Save is enabled only when nothing is busy, an exporter is present and can export, and the
    ''' texture data has a first used mipmap.
    ''' </summary>
    Private Function SaveCommandExecuteCanExecute() As Boolean
        If Busyness.IsBusy Then Return False
        If _exporter Is Nothing Then Return False
        If Not _exporter.CanExport Then Return False

        Return _textureData?.FirstUsedMipmap IsNot Nothing
    End Function

    Private ReadOnly Property Busyness As Services.IBusynessService
        Get
            Return Services.ServiceLocator.Instance.GetService(Of Services.IBusynessService)()
        End Get
    End Property

    ''' <summary>
    ''' The export and the workspace call run on a worker thread, and any exception is shown with
    ''' its stack trace. Finally always clears the busy state and asks WPF to re-query CanExecute so
    ''' the Save button updates.
    ''' </summary>
    Private Async Function SaveCommandExecuteAsync() As Task
        Busyness.SetBusyness("Exporting dds...")
        Try
            Await Task.Run(Sub()
                               _exporter.ExportDDS(_resolver)

                               Workspace.CreateImportTextureDirectoryInfos(_gameComponent)
                           End Sub)
        Catch ex As Exception
            MessageBox.Show(ex.Message & Environment.NewLine & ex.StackTrace, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        Finally
            Busyness.SetIdleness()
            CommandManager.InvalidateRequerySuggested()
        End Try
    End Function
#End Region

#Region " Lazy loading "
    ''' <summary>
    ''' Calls after the first do nothing. Only the mipmaps view model is initialized here; the other
    ''' tabs build their own view models through their factories.
    ''' </summary>
    Public Sub Initialize()
        If Not _isInitialized Then
            _mipmaps.Initialize()

            _isInitialized = True
        End If
    End Sub
#End Region

#Region " ViewModelBase "
    ''' <summary>
    ''' The package is used without a null check, so this expects the constructor to have finished.
    ''' </summary>
    Protected Overrides Sub OnDispose()
        If _mipmaps IsNot Nothing Then
            _mipmaps.Dispose()
            _mipmaps = Nothing
        End If

        _package.ClearCache()
        _package = Nothing

        If _tabItems IsNot Nothing Then
            _tabItems.ForEach(Sub(x) x.Dispose())
            _tabItems = Nothing
        End If

        _resolver = Nothing
        _exporter = Nothing
        _textureData = Nothing
        _texture = Nothing

        MyBase.OnDispose()
    End Sub
#End Region

End Class
End Namespace
