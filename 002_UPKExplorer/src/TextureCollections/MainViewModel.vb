' Backs a texture-browsing screen that loads texture definitions from a repository provider and
' wraps each one in a summary view model. It narrows the list through three filter collections and
' a case-insensitive Id search. Reload rebuilds all of this on a worker thread while the busyness
' service shows a message, and returns any package load errors; the callers show those errors in a
' dialog and then select the first visible texture. Choosing a texture builds a detail view model
' in the background, which is kept only if the selection has not changed meanwhile. Batch export
' walks the visible exportable textures, collects the failures per texture, and reports them
' together.
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Linq
Imports System.Windows
Imports System.Windows.Input
Imports UPK.Explorer.Dialogs
Imports UPK.Explorer.Repositories
Imports UPK.Explorer.Services
Imports UPK.Explorer.Utils
Imports EVBENIA.Presentation
Imports EVBENIA.Presentation.Dialogs
Imports UPK.Utils.ExternalStorages
Imports UPK.Utils.GameProfiles

Namespace TextureCollections

    Public Class MainViewModel
        Inherits ViewModelBase

        ''' <summary>
        ''' Passed to every summary view model, to each filter factory, and to the import-directory
        ''' step after an export.
        ''' </summary>
        Protected ReadOnly _gameComponent As IGameComponent
        Private ReadOnly _dialogDisplayer As IDialogDisplayer
        Private ReadOnly _syncLock As Object = New Object()
        Private _repoProvider As ITextureRepositoryProvider
        Private _externalStorageResolver As IExternalStorageResolver
        ''' <summary>
        ''' Every summary built by the last Reload, in Id order. Filtering always starts from this
        ''' full set, not from the previous filtered result.
        ''' </summary>
        Private _allTextures As IEnumerable(Of TextureSummaryViewModel)
        ''' <summary>
        ''' Holds the three filter collections built in Reload, so UpdateFilters can treat them
        ''' uniformly. Reload clears it before adding new ones.
        ''' </summary>
        Private ReadOnly _allFilters As List(Of FilterCollectionViewModel) = New List(Of FilterCollectionViewModel)()
        Private _typeFilter As FilterCollectionViewModel
        Private _pixelFormatFilter As FilterCollectionViewModel
        Private _storageFilter As FilterCollectionViewModel
        ''' <summary>
        ''' Holds what the filters and the search let through. It is Nothing before the first Reload
        ''' and after DisposeAll.
        ''' </summary>
        Private _filteredTextures As IEnumerable(Of TextureSummaryViewModel)
        Private _selectedTexture As TextureSummaryViewModel
        Private _selectedDetail As Textures.MainViewModel
        Private _searchFilter As String
        ''' <summary>
        ''' Chooses whether Reload reads the repository's AllTextures or its Textures.
        ''' </summary>
        Private _areProxyTexturesShown As Boolean
        Private _ExportTexturesCommand As ICommand
        Private _ShowHideProxyTexturesCommand As ICommand

        ''' <summary>
        ''' Nothing is loaded here; the list stays empty until Initialize runs.
        ''' </summary>
        Public Sub New(gameComponent As IGameComponent, repoProvider As ITextureRepositoryProvider, externalStorageResolver As IExternalStorageResolver, dialogDisplayer As IDialogDisplayer)
            If dialogDisplayer Is Nothing Then
                Throw New ArgumentNullException(NameOf(dialogDisplayer))
            End If

            If repoProvider Is Nothing Then
                Throw New ArgumentNullException(NameOf(repoProvider))
            End If

            If externalStorageResolver Is Nothing Then
                Throw New ArgumentNullException(NameOf(externalStorageResolver))
            End If

            _repoProvider = repoProvider
            _externalStorageResolver = externalStorageResolver
            _dialogDisplayer = dialogDisplayer
            _gameComponent = gameComponent
            ' Both CanExecute checks read the busy state, so neither command can start while a
            ' reload or an export is running.
            ExportTexturesCommand = New AsyncRelayCommand(AddressOf ExportTexturesCommandExecuteAsync, AddressOf ExportTexturesCommandCanExecute)
            ShowHideProxyTexturesCommand = New AsyncRelayCommand(AddressOf ShowHideProxyTexturesCommandExecutAsync, AddressOf ShowHideProxyTexturesCommandCanExecute)
        End Sub

        Public ReadOnly Property StorageFilter As FilterCollectionViewModel
            Get
                Return _storageFilter
            End Get
        End Property

        Public ReadOnly Property TypeFilter As FilterCollectionViewModel
            Get
                Return _typeFilter
            End Get
        End Property

        Public ReadOnly Property PixelFormatFilter As FilterCollectionViewModel
            Get
                Return _pixelFormatFilter
            End Get
        End Property

        Public Property SearchFilter As String
            Get
                Return _searchFilter
            End Get
            Set(value As String)
                ' VB string comparison treats Nothing and an empty string as equal, so switching
                ' between them neither raises a change nor refilters.
                If value <> _searchFilter Then
                    _searchFilter = value
                    OnPropertyChanged(NameOf(SearchFilter))
                    UpdateFilters()
                End If
            End Set
        End Property

        Public Property ExportTexturesCommand As ICommand
            Get
                Return _ExportTexturesCommand
            End Get
            Set(value As ICommand)
                _ExportTexturesCommand = value
            End Set
        End Property

        Public Property ShowHideProxyTexturesCommand As ICommand
            Get
                Return _ShowHideProxyTexturesCommand
            End Get
            Set(value As ICommand)
                _ShowHideProxyTexturesCommand = value
            End Set
        End Property

        Public ReadOnly Property Textures As IEnumerable(Of TextureSummaryViewModel)
            Get
                Return _filteredTextures
            End Get
        End Property

        Public ReadOnly Property TextureCount As Integer
            Get
                ' Returns zero before the first load. Otherwise it counts the array left by the
                ' last UpdateFilters, including the search.
                Return If(_filteredTextures Is Nothing, 0, _filteredTextures.Count())
            End Get
        End Property

        Public ReadOnly Property TextureToExportCount As Integer
            Get
                ' Recounted on demand; OnTexturePropertyChanged re-announces it whenever any
                ' summary's CanExport flips.
                Return If(_filteredTextures Is Nothing, 0, _filteredTextures.Count(Function(x) x.CanExport))
            End Get
        End Property

#Region "Detail"
        Public Property SelectedTexture As TextureSummaryViewModel
            Get
                Return _selectedTexture
            End Get
            Set
                ' Reassigning the same instance does nothing. The detail load is started without
                ' waiting, so SelectedTexture is announced before the matching SelectedDetail
                ' exists.
                If Not Object.ReferenceEquals(Value, _selectedTexture) Then
                    _selectedTexture = Value
                    LoadDetailAsync(Value)
                    OnPropertyChanged(NameOf(SelectedTexture))
                End If
            End Set
        End Property

        Public Property SelectedDetail As Textures.MainViewModel
            Get
                Return _selectedDetail
            End Get
            Set(value As Textures.MainViewModel)
                ' The outgoing detail is disposed before it is replaced. The new one is
                ' initialized before the change is announced, so bindings only ever see an
                ' initialized detail. Assigning Nothing only disposes the old one.
                If Not Object.ReferenceEquals(_selectedDetail, value) Then
                    If _selectedDetail IsNot Nothing Then
                        _selectedDetail.Dispose()
                    End If
                    _selectedDetail = value

                    If value IsNot Nothing Then
                        value.Initialize()
                    End If

                    OnPropertyChanged(NameOf(SelectedDetail))
                End If
            End Set
        End Property
#End Region

#Region "ProxyTextures"
        Public ReadOnly Property HasProxyTextures As Boolean
            Get
                Dim isLoaded As Boolean = _repoProvider.IsLoaded
                ' Checks IsLoaded first so that TextureRepository is never touched before the
                ' provider has loaded.
                Return isLoaded AndAlso _repoProvider.TextureRepository.ResolvedProxyTextureCount > 0
            End Get
        End Property

        Public ReadOnly Property ProxyTextureCount As Integer
            Get
                Dim isLoaded As Boolean = _repoProvider.IsLoaded
                Return If(isLoaded, _repoProvider.TextureRepository.ResolvedProxyTextureCount, 0)
            End Get
        End Property

        Public Property AreProxyTexturesShown As Boolean
            Get
                Return _areProxyTexturesShown
            End Get
            Private Set(value As Boolean)
                If value <> _areProxyTexturesShown Then
                    _areProxyTexturesShown = value
                    OnPropertyChanged(NameOf(AreProxyTexturesShown))
                End If
            End Set
        End Property
#End Region

        Public ReadOnly Property IsAdvancedOrDevMode As Boolean
            Get
                ' Compares modes by their order, so Advanced and any mode ranked above it both
                ' pass.
                Return Workspace.Mode >= Mode.Advanced
            End Get
        End Property

        ''' <summary>
        ''' Returns as soon as loading has started. Textures is still Nothing when this call
        ''' returns.
        ''' </summary>
        Public Sub Initialize()
            InitializeAsync()
        End Sub

        ''' <summary>
        ''' Drops the provider and resolver without disposing them. Only the detail, filters and
        ''' summaries this class created are disposed.
        ''' </summary>
        Protected Overrides Sub OnDispose()
            DisposeAll()
            Me._repoProvider = Nothing
            Me._externalStorageResolver = Nothing
        End Sub

        ''' <summary>
        ''' Filters and summaries are unhooked before they are disposed, so their disposal cannot
        ''' call back into UpdateFilters or the export count. The selection is cleared through the
        ''' field, which starts no detail load and raises no notification. _allFilters keeps its
        ''' stale entries until Reload clears it.
        ''' </summary>
        Private Sub DisposeAll()
            If _selectedDetail IsNot Nothing Then
                _selectedDetail.Dispose()
                _selectedDetail = Nothing
            End If

            DisposeFilterCollection(_typeFilter)
            _typeFilter = Nothing
            DisposeFilterCollection(_pixelFormatFilter)
            _pixelFormatFilter = Nothing
            DisposeFilterCollection(_storageFilter)
            _storageFilter = Nothing

            If _allTextures IsNot Nothing Then
                _allTextures.ToList().ForEach(
                    Sub(x)
                        RemoveHandler x.PropertyChanged, AddressOf OnTexturePropertyChanged
                        x.Dispose()
                    End Sub)
                _allTextures = Nothing
            End If

            _filteredTextures = Nothing
            _selectedTexture = Nothing
        End Sub

        ''' <summary>
        ''' Both callers run this inside Task.Run. The Finally block sets the busyness service back
        ''' to idle even when loading throws.
        ''' </summary>
        Private Function Reload(loadMessage As String) As IDictionary(Of String, String)
            Busyness.SetBusyness(loadMessage)
            Try
            DisposeAll()

            Dim coreTextures As IEnumerable(Of IReadOnlyTextureDefinition) = Nothing
            Dim packageErrors As IDictionary(Of String, String) = Nothing

            ' The provider loads only once. Later reloads reuse the loaded repository, so package
            ' errors can only come back from the first call; after that an empty map is returned.
            If Not _repoProvider.IsLoaded Then
                ' Should block until loaded (can't be loaded asynchronously)..
                packageErrors = _repoProvider.Load()
                Busyness.SetBusyness(loadMessage)
            End If

            If AreProxyTexturesShown Then
                ' Sorting by Id keeps the list order stable between reloads. ToArray takes a
                ' snapshot for this reload.
                coreTextures = _repoProvider.TextureRepository.AllTextures.OrderBy(Function(x) x.Id).Select(Function(x) x).ToArray()
            Else
                coreTextures = _repoProvider.TextureRepository.Textures.OrderBy(Function(x) x.Id).Select(Function(x) x).ToArray()
            End If

            Dim textures As New List(Of TextureSummaryViewModel)
            For Each tex As IReadOnlyTextureDefinition In coreTextures
                ' A definition whose summary cannot be built is skipped without a message, so the
                ' list can be shorter than the repository.
                Try
                    textures.Add(New TextureSummaryViewModel(tex, _gameComponent))
                Catch ex As Exception
                End Try
            Next

            _allTextures = textures.ToArray()

            ' Each summary is watched so that CanExport changes update TextureToExportCount and
            ' the export command's state.
            _allTextures.ToList.ForEach(Sub(x) AddHandler x.PropertyChanged, AddressOf OnTexturePropertyChanged)

            _allFilters.Clear()
            ' Each factory receives the full unfiltered set, so its options cover every loaded
            ' texture.
            _typeFilter = AddFilterCollection(FilterCollectionViewModel.CreateTypeFilter(Me._gameComponent, _allTextures))
            _pixelFormatFilter = AddFilterCollection(FilterCollectionViewModel.CreatePixelFormatFilter(Me._gameComponent, _allTextures))
            _storageFilter = AddFilterCollection(FilterCollectionViewModel.CreateStorageFilter(Me._gameComponent, _allTextures))
            OnPropertyChanged(NameOf(TypeFilter))
            OnPropertyChanged(NameOf(PixelFormatFilter))
            OnPropertyChanged(NameOf(StorageFilter))
            OnPropertyChanged(NameOf(HasProxyTextures))
            OnPropertyChanged(NameOf(ProxyTextureCount))
            ' Runs only after the filters exist. The selection was cleared by DisposeAll, so the
            ' deselect branch in UpdateFilters is skipped here.
            UpdateFilters()
            ' Never returns Nothing, so ShowPackageErrors can call Any without a check.
            Return If(packageErrors Is Nothing, New Dictionary(Of String, String), packageErrors)
            Finally
                Busyness.SetIdleness()
            End Try
        End Function

        Private Function ShowHideProxyTexturesCommandCanExecute() As Boolean
            Return Not Busyness.IsBusy
        End Function

        Private Function AddFilterCollection(vm As FilterCollectionViewModel) As FilterCollectionViewModel
            _allFilters.Add(vm)
            ' DisposeFilterCollection removes this handler again.
            AddHandler vm.Updated, AddressOf OnFilterCollectionUpdated
            Return vm
        End Function

        Private Sub DisposeFilterCollection(vm As FilterCollectionViewModel)
            If vm IsNot Nothing Then
                RemoveHandler vm.Updated, AddressOf OnFilterCollectionUpdated
                vm.Dispose()
            End If
        End Sub

        Private Sub OnFilterCollectionUpdated(sender As Object, e As EventArgs)
            UpdateFilters()
        End Sub

        ''' <summary>
        ''' Of all the summary property changes, only CanExport affects this view model.
        ''' </summary>
        Private Sub OnTexturePropertyChanged(sender As Object, e As PropertyChangedEventArgs)
            Select Case e.PropertyName
                Case NameOf(TextureSummaryViewModel.CanExport)
                    OnPropertyChanged(NameOf(TextureToExportCount))
            End Select
        End Sub

        Private Sub UpdateFilters()
            ' Only the filter collections are checked here, not the search text, so a selection
            ' hidden only by the search stays selected. Clearing it through the property also
            ' removes the detail.
            If _selectedTexture IsNot Nothing AndAlso Not IsFiltered(_selectedTexture) Then
                SelectedTexture = Nothing
            End If

            ' Filter counts are taken before the search is applied. For example, with 100
            ' textures, filters that keep 40 and a search matching 5, each filter's counts reflect
            ' the 40, while Textures shows 5.
            _filteredTextures = _allTextures.Where(AddressOf IsFiltered).ToArray()
            _allFilters.ForEach(Sub(x) x.UpdateFilteredCount(_filteredTextures))

            If Not String.IsNullOrEmpty(_searchFilter) Then
                ' Case-insensitive substring match on the Id; the search text is lowercased again
                ' for each texture.
                _filteredTextures = _filteredTextures.Where(Function(x) x.Id.ToLowerInvariant.Contains(_searchFilter.ToLowerInvariant)).ToArray()
            End If

            OnPropertyChanged(NameOf(Textures))
            OnPropertyChanged(NameOf(TextureCount))
            OnPropertyChanged(NameOf(TextureToExportCount))
        End Sub

        Private Function IsFiltered(vm As TextureSummaryViewModel) As Boolean
            ' A texture passes only if every filter accepts it. With an empty list, as before the
            ' first Reload, every texture passes.
            Return _allFilters.All(Function(x) x.IsFiltered(vm))
        End Function

        Private Function ExportTexturesCommandCanExecute() As Boolean
            ' Also disabled when no visible texture can be exported.
            Return Not Busyness.IsBusy AndAlso TextureToExportCount > 0
        End Function

        Private ReadOnly Property Busyness As IBusynessService
            Get
                ' Fetched from the global service locator on every access, not cached.
                Return ServiceLocator.Instance.GetService(Of IBusynessService)()
            End Get
        End Property

#Region "Reload"
        ''' <summary>
        ''' The detail is built on a worker thread. The continuation compares the chosen texture
        ''' with the current selection and disposes the result if they differ. For example, if the
        ''' user picks A and then B before A's detail is ready, A's detail is discarded and B's is
        ''' kept.
        ''' </summary>
        Private Async Function LoadDetailAsync(value As TextureSummaryViewModel) As Task
            If value Is Nothing Then
                Me.SelectedDetail = Nothing
                Return
            End If

            Dim mvm As Textures.MainViewModel = Nothing
            Await Task.Run(
                Sub()
                    mvm = New Textures.MainViewModel(value.Definition, Me._externalStorageResolver, value.GameComponent, value.Exporter)
                End Sub)
            If Not Object.ReferenceEquals(value, _selectedTexture) Then
                mvm.Dispose()
                Return
            End If
            Me.SelectedDetail = mvm
        End Function

        Private Async Function InitializeAsync() As Task
            ' Reload runs off the UI thread. The await resumes on the calling context, where
            ' errors are shown before the first texture is selected.
            Dim packageErrors = Await Task.Run(Function() Me.Reload("Initializing..."))
            Await ShowPackageErrors(packageErrors)
            ' An empty list yields Nothing, which clears the detail.
            SelectedTexture = Textures.FirstOrDefault()
        End Function

        Private Async Function ShowHideProxyTexturesCommandExecutAsync() As Task
            ' The flag is flipped before reloading because Reload reads it to choose between
            ' AllTextures and Textures.
            AreProxyTexturesShown = Not AreProxyTexturesShown
            Dim packageErrors = Await Task.Run(Function() Me.Reload("Reloading..."))
            Await ShowPackageErrors(packageErrors)
            SelectedTexture = Textures.FirstOrDefault()
        End Function

        Private Async Function ShowPackageErrors(packageErrors As IDictionary(Of String, String)) As Task
            ' The dialog is shown only when at least one package failed to load.
            If packageErrors.Any() Then
                Dim errorsVM As New ErrorsViewModel(
                        $"{packageErrors.Count} package(s) with error",
                        "Package", "Error",
                        packageErrors)

                Await _dialogDisplayer.ShowDialogAsync(errorsVM)
            End If
        End Function

        Private Async Function ExportTexturesCommandExecuteAsync() As Task
            Dim errors = New Dictionary(Of String, String)
            Try
                ' Takes a snapshot of the visible exportable textures, with the search already
                ' applied, before work moves to the worker thread.
                Dim texturesToExport As TextureSummaryViewModel() = _filteredTextures.Where(Function(x) x.CanExport).ToArray()
                ' The item count is the progress total.
                Busyness.SetBusyness("Exporting dds...", texturesToExport.Count())

                Await Task.Run(
                    Sub()
                        For index = 0 To texturesToExport.Count() - 1
                            Try
                                texturesToExport(index).ExportDDS(Me._externalStorageResolver)
                            Catch ex As Exception
                                errors.Add(texturesToExport(index).Id, ex.Message)
                            End Try

                            ' Progress is 1-based; after the third of 10 textures it reports 3.
                            ' Cancellation is checked after each item, so the current texture
                            ' always finishes and the remaining ones are skipped.
                            Busyness.SetProgress(index + 1, Nothing)
                            If Busyness.IsCancelling Then
                                Exit For
                            End If
                        Next

                        ' Runs after the loop whether it finished or was cancelled.
                        Workspace.CreateImportTextureDirectoryInfos(Me._gameComponent)
                    End Sub)

                If errors.Any() Then
                    ' Goes idle before the dialog opens so the report is not left behind a busy
                    ' state; the Finally block sets idle again.
                    Busyness.SetIdleness()
                    ' The total counts the whole snapshot, even if cancellation stopped the loop
                    ' early. For example, 2 failures among 10 selected textures gives "2/10
                    ' textures could not be exported".
                    Dim errorsVM As New ErrorReportViewModel(
                            $"{errors.Count}/{texturesToExport.Count()} textures could not be exported",
                            "Texture", "Error",
                            errors)
                    Await _dialogDisplayer.ShowDialogAsync(errorsVM)
                End If
            Catch ex As Exception
                ' Any other exception is shown with its stack trace and not rethrown, so the
                ' command's task still completes normally.
                MessageBox.Show(ex.Message & Environment.NewLine & ex.StackTrace, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Finally
                Busyness.SetIdleness()
            End Try
        End Function
#End Region
    End Class

End Namespace
