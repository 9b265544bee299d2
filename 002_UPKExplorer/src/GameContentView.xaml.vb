' Dialog content for one game instance, showing a title, platform text and lazily built tabs for
' its packages. The constructor builds the title, InitTabs adds the tabs and selects the first,
' and the view model then subscribes to the busyness service. OnDispose removes that subscription
' and disposes every tab.
Imports EVBENIA.Presentation.Dialogs
Imports UPK.Utils
Imports UPK.Explorer.Utils
Imports UPK.Explorer.PackageCollections
Imports UPK.Explorer.Services

Public Class GameContentView
End Class

Public Class GameContentViewModel
    Inherits DialogViewModelBase

    Private ReadOnly _title As String
    Private ReadOnly _instance As Installations.GameInstance
    Private ReadOnly _platform As String
    ''' <summary>
    ''' Not ReadOnly because OnDispose sets it to Nothing; a second dispose then skips the tab loop.
    ''' </summary>
    Private _tabItems As New List(Of LazyTabItemViewModel)
    Private _selectedTabItem As LazyTabItemViewModel
    ''' <summary>
    ''' Holds the service instance whose PropertyChanged was subscribed, so that same instance is
    ''' unsubscribed later even though Busyness looks the service up on each access.
    ''' </summary>
    Private _busyness As INotifyPropertyChanged

    Public Sub New(ByVal instance As Installations.GameInstance, ByVal packages As IEnumerable(Of Adapters.IPackageAdapter),
                    ByVal externalStorageResolver As ExternalStorages.IExternalStorageResolver,
                    ByVal gameComponent As UPK.Utils.GameProfiles.IGameComponent, ByVal repoProvider As Utils.ITextureRepositoryProvider,
                    ByVal dialogDisplayer As IDialogDisplayer)
        MyBase.New(False)
        ' For a DLC the title joins game and DLC names, e.g. game "G" with DLC "D" gives "G: D";
        ' otherwise it is just the game name.
        _title = gameComponent.Game.DisplayName
        If gameComponent.IsDLC Then
            _title &= ": " & gameComponent.DisplayName
        End If
        _platform = gameComponent.Game.Platform.ToString()
        _instance = instance
        InitTabs(packages, externalStorageResolver, gameComponent, repoProvider, dialogDisplayer)
        ' The busyness service raises IsBusy itself; it is relayed so the tab content can be
        ' disabled while a task runs.
        _busyness = TryCast(Busyness, INotifyPropertyChanged)
        ' TryCast leaves _busyness Nothing when the service does not raise change events; IsBusy
        ' still reads the service but the view then gets no updates.
        If _busyness IsNot Nothing Then AddHandler _busyness.PropertyChanged, AddressOf OnBusynessPropertyChanged
    End Sub

    Public ReadOnly Property Title() As String
        Get
            Return _title
        End Get
    End Property

    Public ReadOnly Property Platform() As String
        Get
            Return _platform
        End Get
    End Property

    Public ReadOnly Property TabItems() As IEnumerable(Of LazyTabItemViewModel)
        Get
            Return _tabItems
        End Get
    End Property

    Public Property SelectedTabItem() As LazyTabItemViewModel
        Get
            Return _selectedTabItem
        End Get
        Set(ByVal value As LazyTabItemViewModel)
            If Not Object.ReferenceEquals(value, _selectedTabItem) Then
                _selectedTabItem = value
                OnPropertyChanged("SelectedTabItem")
            End If
        End Set
    End Property

    Public ReadOnly Property GameInstance() As Installations.GameInstance
        Get
            Return _instance
        End Get
    End Property

    Public ReadOnly Property IsBusy As Boolean
        Get
            Return Busyness.IsBusy
        End Get
    End Property

    Private ReadOnly Property Busyness As IBusynessService
        Get
            Return ServiceLocator.Instance.GetService(Of IBusynessService)()
        End Get
    End Property

    Private Sub OnBusynessPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        ' Only IsBusy changes are relayed; other service properties are ignored.
        If e.PropertyName = NameOf(IBusynessService.IsBusy) Then OnPropertyChanged(NameOf(IsBusy))
    End Sub

    Protected Overrides Sub OnDispose()
        If _busyness IsNot Nothing Then
            ' Removing the handler drops the service's delegate to this view model once it is
            ' disposed.
            RemoveHandler _busyness.PropertyChanged, AddressOf OnBusynessPropertyChanged
            _busyness = Nothing
        End If

        If _tabItems IsNot Nothing Then
            _tabItems.ForEach(Sub(x) x.Dispose())
            _tabItems = Nothing
        End If

        _selectedTabItem = Nothing

        MyBase.OnDispose()
    End Sub

    Private Sub InitTabs(ByVal packages As IEnumerable(Of Adapters.IPackageAdapter), ByVal externalStorageResolver As ExternalStorages.IExternalStorageResolver, ByVal gameComponent As UPK.Utils.GameProfiles.IGameComponent, ByVal repoProvider As Utils.ITextureRepositoryProvider, ByVal dialogDisplayer As IDialogDisplayer)
        ' The patch tab is offered only when the workspace mode is GameMod or a later value of
        ' that enum.
        If Workspace.Mode >= Utils.Mode.GameMod Then
            ' The patch view model is built by the lambda, not here.
            _tabItems.Add(New LazyTabItemViewModel("Create game patch", Function() New PackageCollections.MainViewModel(packages, gameComponent, externalStorageResolver, dialogDisplayer, False)))
        End If

        Dim tabsFactory As New TabFactory(packages, gameComponent, repoProvider, externalStorageResolver, dialogDisplayer, False)
        ' Each factory method may return Nothing, so every result is checked before it is added;
        ' tab order is patch, texture extraction, texture pack, mesh.
        Dim tabItem = tabsFactory.CreateExtractTexturesTab(System.Windows.Media.Brushes.Black)

        If tabItem IsNot Nothing Then
            _tabItems.Add(tabItem)
        End If

        tabItem = tabsFactory.CreateTexturePackTab(System.Windows.Media.Brushes.Black, Nothing)

        If tabItem IsNot Nothing Then
            _tabItems.Add(tabItem)
        End If

        tabItem = tabsFactory.CreateMeshTab(System.Windows.Media.Brushes.Black)

        If tabItem IsNot Nothing Then
            _tabItems.Add(tabItem)
        End If

        ' Goes through the property so a change notification is raised; with no tabs the selection
        ' is Nothing.
        SelectedTabItem = _tabItems.FirstOrDefault()
    End Sub
End Class
