' Builds the lazily created tabs of the package dialog. Each tab gets a header, a foreground brush
' and a lambda that constructs and initializes its view model with the packages, game component,
' repository provider, storage resolver and dialog displayer held here. The view model is built
' only when the lambda is invoked. The texture pack and mesh tabs depend on platform, workspace
' mode and package profiles, and their factory methods return Nothing when those conditions fail,
' so callers must check for Nothing before adding them.
Imports UPK.Utils.ExternalStorages
Imports UPK.Utils.Adapters
Imports System.Windows.Media
Imports UPK.Utils.GameProfiles

Public Class TabFactory
    Private ReadOnly _packages As IEnumerable(Of IPackageAdapter)
    Private ReadOnly _gameComponent As IGameComponent
    Private ReadOnly _repoProvider As Utils.ITextureRepositoryProvider
    Private ReadOnly _externalStorageResolver As IExternalStorageResolver
    Private ReadOnly _dialogDisplayer As Presentation.Dialogs.IDialogDisplayer
    Private ReadOnly _isSinglePackage As Boolean

    Public Sub New(packages As IEnumerable(Of IPackageAdapter),
                   gameComponent As IGameComponent,
                   repoProvider As Utils.ITextureRepositoryProvider,
                   externalStorageResolver As IExternalStorageResolver,
                   dialogDisplayer As Presentation.Dialogs.IDialogDisplayer,
                   isSinglePackage As Boolean)
        _packages = packages
        _gameComponent = gameComponent
        _repoProvider = repoProvider
        _externalStorageResolver = externalStorageResolver
        _dialogDisplayer = dialogDisplayer
        _isSinglePackage = isSinglePackage
    End Sub

    ''' <summary>
    ''' Created unconditionally, unlike the texture pack and mesh tabs.
    ''' </summary>
    Public Function CreateExtractTexturesTab(foregroundColor As Brush) As Presentation.Dialogs.LazyTabItemViewModel
        Return New Presentation.Dialogs.LazyTabItemViewModel("Extract textures",
            Function()
                Dim result = New TextureCollections.MainViewModel(_gameComponent, _repoProvider, _externalStorageResolver, _dialogDisplayer)
                result.Initialize()
                Return result
            End Function, foregroundColor)
    End Function

    Public Function CreateTexturePackTab(foregroundColor As Brush, closeAction As Action) As Presentation.Dialogs.LazyTabItemViewModel
        Dim texturePackTab As Presentation.Dialogs.LazyTabItemViewModel = Nothing
        ' Returns Nothing when the game's platform does not support texture encoding.
        If PlatformFeatures.IsTextureEncodingSupported(_gameComponent.Game.Platform) Then
            Dim header = "Create texture pack"
            ' With a single package the tab injects textures into it, so the header changes but
            ' the view model type stays the same.
            If _isSinglePackage Then
                header = "Inject textures"
            End If
            texturePackTab = New Presentation.Dialogs.LazyTabItemViewModel(header,
            Function()
                ' closeAction is passed through so the texture pack view model can close the
                ' dialog.
                Dim result = New TexturePacks.MainViewModel(_isSinglePackage, _packages, _gameComponent, _repoProvider, _dialogDisplayer, closeAction)
                result.Initialize()
                Return result
            End Function, foregroundColor)
        End If

        Return texturePackTab
    End Function

    Public Function CreateMeshTab(foregroundColor As Brush) As Presentation.Dialogs.LazyTabItemViewModel
        Dim meshesTab As Presentation.Dialogs.LazyTabItemViewModel = Nothing
        ' Requires Advanced mode or higher, and at least one package whose profile supports static
        ' or skeletal meshes; otherwise returns Nothing.
        If Utils.Workspace.Mode >= Utils.Mode.Advanced Then
            If _packages.Any(Function(x) x.Profile.Mesh.StaticMesh.IsSupported OrElse
                             x.Profile.Mesh.SkeletalMesh.IsSupported) Then
                meshesTab = New Presentation.Dialogs.LazyTabItemViewModel("Meshes",
                Function()
                    Dim result = New MeshCollections.MainViewModel(_packages, _gameComponent, _isSinglePackage, _externalStorageResolver)
                    result.Initialize()
                    Return result
                End Function, foregroundColor)
            End If
        End If

        Return meshesTab
    End Function
End Class
