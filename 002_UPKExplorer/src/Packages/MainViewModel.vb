Imports System.ComponentModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media

Imports UPK.Utils.Adapters
Imports UPK.Utils.BinaryExports
Imports UPK.Utils.ExternalStorages
Imports UPK.Utils.GameProfiles
Imports UPK.Utils.Packages

Imports UPK.Explorer.Packages.ObjectCollection

Namespace Packages

    ''' <summary>
    ''' Main package viewmodel
    ''' </summary>
    Public Class MainViewModel
        Inherits EVBENIA.Presentation.Dialogs.DialogViewModelBase
        Implements IPackageDialogService

#Region "Constructor"
        ''' <summary>
        ''' Only the objects view model receives the game component and the storage resolver;
        ''' nothing else in this class reads them.
        ''' </summary>
        Private ReadOnly _gameComponent As IGameComponent
        Private ReadOnly _externalStorageResolver As IExternalStorageResolver
        ''' <summary>
        ''' Patch file that the load patch command reads; a load is offered only if it exists and
        ''' the dialog is not for a single package.
        ''' </summary>
        Private ReadOnly _exportFile As FileInfo
        Private ReadOnly _dialogDisplayer As EVBENIA.Presentation.Dialogs.IDialogDisplayer
        ''' <summary>
        ''' Label built once in the constructor from the package's compression state and never
        ''' recomputed.
        ''' </summary>
        Private ReadOnly _compression As String
        ''' <summary>
        ''' Read from FileInfo.Length at construction, so it always shows the size of the opened
        ''' file, not of any saved copy.
        ''' </summary>
        Private ReadOnly _size As Long
        Private ReadOnly _isSinglePackage As Boolean
        Private _package As IPackageAdapter
        ''' <summary>
        ''' Aggregate of the children's dirty flags, recomputed by UpdateShowSaveCopy whenever a
        ''' child reports IsDirty.
        ''' </summary>
        Private _isDirty As Boolean
        ''' <summary>
        ''' Cleared after a successful patch load, so each dialog applies the patch at most once.
        ''' </summary>
        Private _canLoadPatch As Boolean
        Private _showLoadPatchNotification As Boolean
        ''' <summary>
        ''' Set to Nothing in OnDispose, which is also what keeps a second dispose from touching the
        ''' tabs again.
        ''' </summary>
        Private _tabItems As New List(Of EVBENIA.Presentation.Dialogs.LazyTabItemViewModel)()
        Private _showSaveCopy As Boolean
        Private _selectedTabItem As EVBENIA.Presentation.Dialogs.LazyTabItemViewModel
        ''' <summary>
        ''' Starts True because no child exists yet; UpdateIsValid later recomputes it from the
        ''' names and object imports children only.
        ''' </summary>
        Private _isValid As Boolean
        ''' <summary>
        ''' The four child view models stay Nothing until their tab, a manager property, a patch
        ''' load or an export creates them; Nothing means "never opened" and counts as clean and
        ''' valid.
        ''' </summary>
        Private _names As NamesViewModel
        Private _objects As ObjectCollection.MainViewModel
        Private _objectImports As ObjectImportsViewModel
        Private _objectExports As ObjectExportsViewModel

        ''' <summary>
        ''' Only package is checked for null; the other arguments are stored or passed on unchecked.
        ''' </summary>
        Public Sub New(package As IPackageAdapter, isSinglePackage As Boolean, gameComponent As IGameComponent, externalStorageResolver As IExternalStorageResolver, exportFile As FileInfo, dialogDisplayer As EVBENIA.Presentation.Dialogs.IDialogDisplayer, repoProvider As Utils.ITextureRepositoryProvider)
            MyBase.New(False)

            If (package Is Nothing) Then
                Throw New ArgumentNullException("package")
            End If

            _package = package
            _gameComponent = gameComponent
            _externalStorageResolver = externalStorageResolver
            _dialogDisplayer = dialogDisplayer
            _isSinglePackage = isSinglePackage

            ' Full compression is tested first, so a package that reports both flags gets the
            ' "Fully compressed (flag)" label rather than "Compressed (flag)".
            If _package.IsFullyCompressed Then
                _compression = $"Fully compressed ({_package.CompressionFlag})"
            ElseIf (_package.IsCompressed) Then
                _compression = $"Compressed ({_package.CompressionFlag})"
            Else
                _compression = "Uncompressed"
            End If

            ' FileInfo.Length throws if the file is gone, so the package file must still exist
            ' when the dialog is built.
            _size = _package.FileInfo.Length

            ' Tab headers embed the counts taken now, e.g. "Names (120)"; they are fixed strings
            ' and do not change when entries are added later.
            _tabItems.Add(New EVBENIA.Presentation.Dialogs.LazyTabItemViewModel($"Names ({_package.Names.NameEntries.Count()})", AddressOf CreateNamesViewModel, Brushes.Black))
            ' The objects factory differs from the others: it initializes the view model itself,
            ' in the background, so the tab can appear before loading finishes.
            _tabItems.Add(New EVBENIA.Presentation.Dialogs.LazyTabItemViewModel($"Objects ({_package.ObjectExports.Count()})",
                              Function()
                                  ' The check has to come before CreateObjectsViewModel, which
                                  ' fills _objects; checking afterwards would always see an
                                  ' existing instance and never initialize it.
                                  Dim isNew As Boolean = _objects Is Nothing
                                  Dim result As ObjectCollection.MainViewModel = CreateObjectsViewModel()

                                  If (isNew) Then
                                      ' Started and not awaited, so exceptions from Initialize are
                                      ' not caught here and the tab may show a partly loaded
                                      ' model.
                                      Task.Run(Sub() result.Initialize())
                                  End If

                                  _objects = result

                                  Return result
                              End Function,
                              Brushes.Black))
            _tabItems.Add(New EVBENIA.Presentation.Dialogs.LazyTabItemViewModel($"Object Exports ({_package.ObjectExports.Count()})", AddressOf CreateObjectExportsViewModel, Brushes.Black))
            _tabItems.Add(New EVBENIA.Presentation.Dialogs.LazyTabItemViewModel($"Object Imports ({_package.ObjectImports.Count()})", AddressOf CreateObjectImportsViewModel, Brushes.Black))
            ' Each TabFactory method may return Nothing, and only non-null tabs are added, so the
            ' tab count for a single package can vary.
            If (isSinglePackage) Then
                Dim tabFactory = New TabFactory(New IPackageAdapter() {package}, gameComponent, repoProvider, externalStorageResolver, dialogDisplayer, True)
                Dim tab As EVBENIA.Presentation.Dialogs.LazyTabItemViewModel = tabFactory.CreateExtractTexturesTab(Brushes.DarkBlue)
                If (Not tab Is Nothing) Then
                    _tabItems.Add(tab)
                End If

                ' The texture pack tab receives Close so it can shut this dialog itself.
                tab = tabFactory.CreateTexturePackTab(Brushes.DarkBlue, AddressOf Me.Close)
                If (Not tab Is Nothing) Then
                    _tabItems.Add(tab)
                End If

                tab = tabFactory.CreateMeshTab(Brushes.DarkBlue)
                If (Not tab Is Nothing) Then
                    _tabItems.Add(tab)
                End If
            End If

            ' These two view models are built fresh each time their factory runs and are not
            ' stored in fields, so they take no part in the dirty, valid, save or patch logic.
            If (Utils.Workspace.Mode = Utils.Mode.Development) Then
                _tabItems.Add(New EVBENIA.Presentation.Dialogs.LazyTabItemViewModel("Data blocks", Function() As EVBENIA.Presentation.ViewModelBase
                                                                                                   Dim viewModel As New DataBlocksViewModel(package)
                                                                                                   viewModel.Initialize()

                                                                                                   Return viewModel
                                                                                               End Function, Brushes.OliveDrab))
                _tabItems.Add(New EVBENIA.Presentation.Dialogs.LazyTabItemViewModel("Disk blocks", Function() As EVBENIA.Presentation.ViewModelBase
                                                                                                   Dim viewModel As New DiskBlocksViewModel(package)
                                                                                                   viewModel.Initialize()

                                                                                                   Return viewModel
                                                                                               End Function, Brushes.OliveDrab))
            End If

            ' The list always holds at least the four table tabs here, so the Names tab starts
            ' selected.
            _selectedTabItem = _tabItems.FirstOrDefault()

            ' SaveCommand and LoadPatchCommand are async commands; IgnorePatchCommand is
            ' synchronous because it only hides the notification.
            _SaveCommand = New EVBENIA.Presentation.AsyncRelayCommand(AddressOf SaveCommandExecuteAsync, AddressOf SaveCommandExecuteCanExecute)

            _LoadPatchCommand = New EVBENIA.Presentation.AsyncRelayCommand(AddressOf LoadPatchCommandExecuteAsync, AddressOf LoadPatchCommandExecuteCanExecute)
            _IgnorePatchCommand = New EVBENIA.Presentation.RelayCommand(AddressOf IgnorePatchCommandExecute, AddressOf IgnorePatchCommandExecuteCanExecute)

            ' Valid until a names or imports child reports otherwise through UpdateIsValid.
            _isValid = True

            _exportFile = exportFile
            ' For example, an existing patch file with isSinglePackage False gives True, and the
            ' notification starts visible; a missing file or a single package gives False for
            ' both.
            _canLoadPatch = Not (_exportFile Is Nothing) AndAlso _exportFile.Exists AndAlso Not isSinglePackage
            _showLoadPatchNotification = _canLoadPatch
        End Sub
#End Region

#Region "Commands"
        ''' <summary>
        ''' Read-only auto properties; the constructor assigns their backing fields directly.
        ''' </summary>
        Public ReadOnly Property LoadPatchCommand As ICommand
        Public ReadOnly Property IgnorePatchCommand As ICommand
        Public ReadOnly Property SaveCommand As ICommand

#End Region

#Region "Properties"
        ''' <summary>
        ''' Relative path and file name of the package, as the adapter supplies it.
        ''' </summary>
        Public ReadOnly Property Name As String
            Get
                Return _package.RelativePathFileName
            End Get
        End Property

        ''' <summary>
        ''' This and the next two properties read the package profile's id on every access; nothing
        ''' is cached.
        ''' </summary>
        Public ReadOnly Property PackageVersion As Integer
            Get
                Return _package.Profile.Id.FileVersion
            End Get
        End Property

        Public ReadOnly Property LicenseeVersion As Integer
            Get
                Return _package.Profile.Id.LicenseeVersion
            End Get
        End Property

        Public ReadOnly Property Platform As String
            Get
                Return _package.Profile.Id.Platform.ToString()
            End Get
        End Property

        Public ReadOnly Property IsSinglePackage As Boolean
            Get
                Return _isSinglePackage
            End Get
        End Property

        Public ReadOnly Property Compression As String
            Get
                Return _compression
            End Get
        End Property

        Public ReadOnly Property Size As Long
            Get
                Return _size
            End Get
        End Property

        ''' <summary>
        ''' UpdateShowSaveCopy sets this to IsDirty AndAlso _isSinglePackage; it raises a
        ''' notification only on a real change.
        ''' </summary>
        Public Property ShowSaveCopy As Boolean
            Get
                Return _showSaveCopy
            End Get
            Set(value As Boolean)
                If (value <> _showSaveCopy) Then
                    _showSaveCopy = value
                    Me.OnPropertyChanged("ShowSaveCopy")
                End If
            End Set
        End Property

        ''' <summary>
        ''' The setter is public, but UpdateShowSaveCopy overwrites the value the next time any
        ''' child reports IsDirty.
        ''' </summary>
        Public Property IsDirty As Boolean
            Get
                Return _isDirty
            End Get
            Set(value As Boolean)
                If (value <> _isDirty) Then
                    _isDirty = value
                    Me.OnPropertyChanged("IsDirty")
                End If
            End Set
        End Property

        Public ReadOnly Property TabItems As IEnumerable(Of EVBENIA.Presentation.Dialogs.LazyTabItemViewModel)
            Get
                Return _tabItems
            End Get
        End Property

        ''' <summary>
        ''' Compares by reference, so setting the same tab instance again raises no notification.
        ''' </summary>
        Public Property SelectedTabItem As EVBENIA.Presentation.Dialogs.LazyTabItemViewModel
            Get
                Return _selectedTabItem
            End Get
            Set(value As EVBENIA.Presentation.Dialogs.LazyTabItemViewModel)
                If (Not Object.ReferenceEquals(value, _selectedTabItem)) Then
                    _selectedTabItem = value
                    Me.OnPropertyChanged("SelectedTabItem")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Reading this property has a side effect: on first access it builds, initializes and
        ''' subscribes to the names view model.
        ''' </summary>
        Public ReadOnly Property NameManager As INameManager Implements IPackageDialogService.NameManager
            Get
                Return CreateNamesViewModel()
            End Get
        End Property

        Public ReadOnly Property ObjectExportManager As IObjectExportManager Implements IPackageDialogService.ObjectExportManager
            Get
                Return CreateObjectExportsViewModel()
            End Get
        End Property

        ''' <summary>
        ''' Unlike the two managers above, this never builds anything; it returns Nothing until the
        ''' Objects tab or a patch load creates the objects view model.
        ''' </summary>
        Public ReadOnly Property ObjectManager As IObjectManager Implements IPackageDialogService.ObjectManager
            Get
                Return _objects
            End Get
        End Property

        Public ReadOnly Property Value As IPackageAdapter
            Get
                Return _package
            End Get
        End Property

        Public Property CanLoadPatch As Boolean
            Get
                Return _canLoadPatch
            End Get
            Set(value As Boolean)
                If (_canLoadPatch <> value) Then
                    _canLoadPatch = value
                    Me.OnPropertyChanged("CanLoadPatch")
                End If
            End Set
        End Property

        Public Property ShowLoadPatchNotification As Boolean
            Get
                Return _showLoadPatchNotification
            End Get
            Set(value As Boolean)
                If (value <> _showLoadPatchNotification) Then
                    _showLoadPatchNotification = value
                    Me.OnPropertyChanged("ShowLoadPatchNotification")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Looked up through the service locator on every access rather than stored.
        ''' </summary>
        Private ReadOnly Property Busyness As UPK.Explorer.Services.IBusynessService
            Get
                Return UPK.Explorer.Services.ServiceLocator.Instance.GetService(Of UPK.Explorer.Services.IBusynessService)()
            End Get
        End Property
#End Region

#Region "Command actions"
        ''' <summary>
        ''' Only hides the notification; CanLoadPatch stays True, so the load command remains
        ''' available.
        ''' </summary>
        Private Sub IgnorePatchCommandExecute()
            Me.ShowLoadPatchNotification = False
        End Sub
        ''' <summary>
        ''' The dialog task is not awaited; the notification receives Close so it can close this
        ''' dialog.
        ''' </summary>
        Private Sub ShowCreateCopyNotification(packagName As String)
            _dialogDisplayer.ShowDialogAsync(New Explorer.Dialogs.SaveCopyNotificationViewModel(packagName, AddressOf Me.Close))
        End Sub
#End Region

#Region "Command CanExecute"
        ''' <summary>
        ''' Requiring a clean state means a patch can never be merged over unsaved edits; the ignore
        ''' command below uses the same condition.
        ''' </summary>
        Private Function LoadPatchCommandExecuteCanExecute() As Boolean
            Return Not Me.Busyness.IsBusy AndAlso Not Me.IsDirty AndAlso _canLoadPatch
        End Function

        Private Function IgnorePatchCommandExecuteCanExecute() As Boolean
            Return Not Me.Busyness.IsBusy AndAlso Not Me.IsDirty AndAlso _canLoadPatch
        End Function

        ''' <summary>
        ''' Saving needs only a valid state and an idle service; it is allowed even when nothing is
        ''' dirty, in which case the copy is written from the unchanged package.
        ''' </summary>
        Private Function SaveCommandExecuteCanExecute() As Boolean
            Return Not Me.Busyness.IsBusy AndAlso _isValid
        End Function
#End Region

        ''' <summary>
        ''' Imports and exports forward both IsDirty and IsValid, the objects handler forwards only
        ''' IsDirty, and names forwards both.
        ''' </summary>
        Private Sub OnObjectImportsPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
            If (e.PropertyName = "IsDirty") Then
                UpdateShowSaveCopy()
            ElseIf (e.PropertyName = "IsValid") Then
                UpdateIsValid()
            End If
        End Sub

        Private Sub OnObjectExportsPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
            If (e.PropertyName = "IsDirty") Then
                UpdateShowSaveCopy()
            ElseIf (e.PropertyName = "IsValid") Then
                UpdateIsValid()
            End If
        End Sub

        Private Sub OnObjectsPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
            If (e.PropertyName = "IsDirty") Then
                UpdateShowSaveCopy()
            End If
        End Sub

        Private Sub OnNamesPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
            If (e.PropertyName = "IsDirty") Then
                UpdateShowSaveCopy()
            ElseIf (e.PropertyName = "IsValid") Then
                UpdateIsValid()
            End If
        End Sub

        ''' <summary>
        ''' Children that were never created count as clean; for example, dirty names and a single
        ''' package give IsDirty True and ShowSaveCopy True, and the same edit in a multi-package
        ''' dialog leaves ShowSaveCopy False.
        ''' </summary>
        Private Sub UpdateShowSaveCopy()
            Me.IsDirty = If((Not _names Is Nothing AndAlso _names.IsDirty) _
                OrElse (Not _objects Is Nothing AndAlso _objects.IsDirty) _
                OrElse (Not _objectImports Is Nothing AndAlso _objectImports.IsDirty) _
                OrElse (Not _objectExports Is Nothing AndAlso _objectExports.IsDirty), True, False)

            Me.ShowSaveCopy = Me.IsDirty AndAlso _isSinglePackage
        End Sub

        ''' <summary>
        ''' A missing child counts as valid; no property change is raised here, so the save command
        ''' picks up the new value only when its CanExecute is queried again.
        ''' </summary>
        Private Sub UpdateIsValid()
            _isValid = (_names Is Nothing OrElse _names.IsValid) AndAlso (_objectImports Is Nothing OrElse _objectImports.IsValid)
        End Sub

#Region "Tabs"
        ''' <summary>
        ''' The first call builds, initializes and subscribes; later calls return the same instance,
        ''' so the handler is attached exactly once per child.
        ''' </summary>
        Private Function CreateNamesViewModel() As NamesViewModel
            If (_names Is Nothing) Then
                _names = New NamesViewModel(_package, Me)
                _names.Initialize()

                'Acts as a cache
                AddHandler _names.PropertyChanged, AddressOf OnNamesPropertyChanged
            End If

            Return _names
        End Function

        ''' <summary>
        ''' Unlike the other factories this does not call Initialize; the Objects tab does it on a
        ''' background task and a patch load does it inline.
        ''' </summary>
        Private Function CreateObjectsViewModel() As ObjectCollection.MainViewModel
            If (_objects Is Nothing) Then
                _objects = New ObjectCollection.MainViewModel(_package, Me, _gameComponent, _externalStorageResolver, _isSinglePackage)

                'Acts as a cache
                AddHandler _objects.PropertyChanged, AddressOf OnObjectsPropertyChanged
            End If

            Return _objects
        End Function

        Private Function CreateObjectImportsViewModel() As ObjectImportsViewModel
            If (_objectImports Is Nothing) Then
                _objectImports = New ObjectImportsViewModel(_package, Me)
                _objectImports.Initialize()

                'Acts as a cache

                AddHandler _objectImports.PropertyChanged, AddressOf OnObjectImportsPropertyChanged
            End If

            Return _objectImports
        End Function

        Private Function CreateObjectExportsViewModel() As ObjectExportsViewModel
            If (_objectExports Is Nothing) Then
                ' The exports view model gets only the package, not this dialog service, unlike
                ' the names and imports view models.
                _objectExports = New ObjectExportsViewModel(_package)
                _objectExports.Initialize()

                'Acts as a cache
                AddHandler _objectExports.PropertyChanged, AddressOf OnObjectExportsPropertyChanged
            End If

            Return _objectExports
        End Function
#End Region

#Region "IPackageDialogService"
        ''' <summary>
        ''' Exports differences to a game patch file
        ''' </summary>
        Public Sub ExportGamePatch(gamePatchDirectory As DirectoryInfo)
            ' For each table, a child that was never opened cannot hold edits, so it contributes
            ' an update carrying the current entry count and no entries.
            Dim names As UPK.Utils.GamePatches.TableUpdate(Of FNameEntry) = Nothing

            If (_names Is Nothing) Then
                names = New UPK.Utils.GamePatches.TableUpdate(Of FNameEntry)(_package.Names.Names.Count(), Array.Empty(Of UPK.Utils.GamePatches.TableEntryUpdate(Of FNameEntry))())
            Else
                names = _names.GetPackagePatchEntry()
            End If

            Dim objectImports As UPK.Utils.GamePatches.TableUpdate(Of FObjectImport) = Nothing
            If (_objectImports Is Nothing) Then
                objectImports = New UPK.Utils.GamePatches.TableUpdate(Of FObjectImport)(_package.ObjectImports.Count(), Array.Empty(Of UPK.Utils.GamePatches.TableEntryUpdate(Of FObjectImport))())
            Else
                objectImports = _objectImports.GetPackagePatchEntry()
            End If

            Dim objectExports As UPK.Utils.GamePatches.TableUpdate(Of FObjectExport) = Nothing
            If (_objectExports Is Nothing) Then
                objectExports = New UPK.Utils.GamePatches.TableUpdate(Of FObjectExport)(_package.ObjectExports.Count(), Array.Empty(Of UPK.Utils.GamePatches.TableEntryUpdate(Of FObjectExport))())
            Else
                objectExports = _objectExports.GetPackagePatchEntry()
            End If
            ' The patch file name comes from the package adapter and is placed in the given
            ' directory.
            Dim exportFileName As String = Path.Combine(gamePatchDirectory.FullName, _package.PackagePatchFileName)
            ' Starts as an empty array, so a package whose objects were never opened writes no
            ' object updates.
            Dim objectUpdates As IEnumerable(Of UPK.Utils.GamePatches.ObjectUpdate) = Array.Empty(Of UPK.Utils.GamePatches.ObjectUpdate)()
            If Not _objects Is Nothing Then
                objectUpdates = _objects.GetPackagePatchEntry()
            End If

            ' Written with the package's profile, the same profile a later load passes to Read.
            Dim patch As New UPK.Utils.GamePatches.PackagePatch(exportFileName, names, objectImports, objectExports, objectUpdates)
            patch.Write(_package.Profile)
        End Sub

        Public Function CreateNewNameViewModel() As Dialogs.CreateNameViewModel Implements IPackageDialogService.CreateNewNameViewModel
            Return New Dialogs.CreateNameViewModel()
        End Function

        Public Function CreateNewObjectImportViewModel() As Dialogs.CreateObjectImportViewModel Implements IPackageDialogService.CreateNewObjectImportViewModel
            Return New Dialogs.CreateObjectImportViewModel(_package, Me)
        End Function

        Public Function CreateEditObjectImportViewModel(value As IObjectImportAdapter) As Dialogs.CreateObjectImportViewModel Implements IPackageDialogService.CreateEditObjectImportViewModel
            Return New Dialogs.CreateObjectImportViewModel(_package, value, Me)
        End Function

        Public Function CreateSelectNameViewModel(nameIndex As Integer, suffix As Integer) As Dialogs.SelectNames.MainViewModel Implements IPackageDialogService.CreateSelectNameViewModel
            Return New Dialogs.SelectNames.MainViewModel(_package.Names.Names, nameIndex, suffix, True, True)
        End Function

        Public Function CreateSelectObjectReferenceViewModel(reference As Integer, Optional classNameFilter As String = Nothing) As Dialogs.SelectObjectReferences.MainViewModel Implements IPackageDialogService.CreateSelectObjectReferenceViewModel
            Return New Dialogs.SelectObjectReferences.MainViewModel(_package, reference, classNameFilter)
        End Function

        Public Function CreateImportObjectsDialog(sourceObjectName As String, targetPath As String, targetName As String, canRename As Boolean, parentPackageName As String, names As IEnumerable(Of NameEntryExport), objectReferences As IEnumerable(Of ObjectReferenceEntryExport)) As Dialogs.ImportObjects.MainViewModel Implements IPackageDialogService.CreateImportObjectsDialog
            Return New Dialogs.ImportObjects.MainViewModel(_package, sourceObjectName, targetPath, targetName, canRename, parentPackageName, names, objectReferences, Me)
        End Function
#End Region

        ''' <summary>
        ''' Unsubscribes from each child that was created, disposes every tab and clears the
        ''' references before the base cleanup runs.
        ''' </summary>
        Protected Overrides Sub OnDispose()
            If Not _names Is Nothing Then
                RemoveHandler _names.PropertyChanged, AddressOf OnNamesPropertyChanged
            End If

            If Not _objects Is Nothing Then
                RemoveHandler _objects.PropertyChanged, AddressOf OnObjectsPropertyChanged
            End If

            If Not _objectImports Is Nothing Then
                RemoveHandler _objectImports.PropertyChanged, AddressOf OnObjectImportsPropertyChanged
            End If

            If Not _objectExports Is Nothing Then
                RemoveHandler _objectExports.PropertyChanged, AddressOf OnObjectExportsPropertyChanged
            End If

            ' Disposing each tab before dropping the list lets the tabs release their own content;
            ' the Nothing check keeps a repeated dispose from failing.
            If Not _tabItems Is Nothing Then
                _tabItems.ForEach(Sub(x) x.Dispose())
                _tabItems = Nothing
            End If

            _selectedTabItem = Nothing
            _package = Nothing

            MyBase.OnDispose()
        End Sub

        ''' <summary>
        ''' Child dialogs are routed through the displayer given to the constructor.
        ''' </summary>
        Public Overrides Async Function ShowDialogAsync(vm As EVBENIA.Presentation.Dialogs.DialogViewModelBase) As Task(Of Boolean)
            Return Await _dialogDisplayer.ShowDialogAsync(vm)
        End Function

        ''' <summary>
        ''' The patch is read and applied on a background task; objects are created and initialized
        ''' first so that object updates at the end find a loaded view model.
        ''' </summary>
        Private Async Function LoadPatchCommandExecuteAsync() As Task
            Try
                Me.Busyness.SetBusyness("Loading package patch...")
                Await Task.Run(Sub()
                                   Dim patch As New UPK.Utils.GamePatches.PackagePatch(_exportFile.FullName)
                                   patch.Read(_package.Profile)

                                   ' Objects are created here only when the patch has object
                                   ' updates, which is the same condition that uses _objects
                                   ' further down, so that later call never sees Nothing.
                                   If patch.ObjectUpdates.Any() AndAlso _objects Is Nothing Then
                                       CreateObjectsViewModel()
                                       _objects.Initialize()

                                       ' Sets the patch message again once object initialization
                                       ' has finished, so the rest of the load shows it.
                                       Me.Busyness.SetBusyness("Loading package patch...")
                                   End If

                                   If patch.Names.Entries.Any Then
                                       CreateNamesViewModel()
                                       _names.LoadGamePatch(patch.Names)
                                   End If
                                   If patch.ObjectImports.Entries.Any Then
                                       CreateObjectImportsViewModel()
                                       _objectImports.LoadGamePatch(patch.ObjectImports)
                                   End If
                                   If patch.ObjectExports.Entries.Any Then
                                       CreateObjectExportsViewModel()
                                       _objectExports.LoadGamePatch(patch.ObjectExports)
                                   End If

                                   If (patch.ObjectUpdates.Any) Then
                                       ' The exports table's original count is passed with the
                                       ' object updates, so the objects view model receives it
                                       ' alongside the updates.
                                       _objects.LoadGamePatch(patch.ObjectUpdates, patch.ObjectExports.OriginalTableCount)
                                   End If
                               End Sub)
                ' Idleness is set here and again in Finally; after success the flags are cleared,
                ' while after a failure they stay set, so the load can be retried.
                Me.Busyness.SetIdleness()

                Me.CanLoadPatch = False
                Me.ShowLoadPatchNotification = False
            Catch ex As Exception
                ' Errors are shown with their stack trace and not rethrown, so the command
                ' completes normally.
                MessageBox.Show(ex.Message & Environment.NewLine & ex.StackTrace, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Finally
                Me.Busyness.SetIdleness()
            End Try
        End Function

        ''' <summary>
        ''' Always writes a copy and never overwrites the opened file; for example, C:\Games\Foo.upk
        ''' is saved as C:\Games\Foo_copy.upk.
        ''' </summary>
        Private Async Function SaveCommandExecuteAsync() As Task
            Try
                Me.Busyness.SetBusyness("Saving package...")

                Dim file As FileInfo = _package.FileInfo
                Dim filenameWithoutExt As String = Path.GetFileNameWithoutExtension(file.FullName)
                ' Built by joining with a backslash, so the name follows the Windows path form.
                Dim copyFilename As String = $"{file.DirectoryName}\{filenameWithoutExt}_copy{file.Extension}"
                Await Task.Run(Sub()
                                   ' Holds one entry per dirty table; each key is added at most
                                   ' once, so Add cannot hit a duplicate.
                                   Dim tableSizeDiff As New Dictionary(Of DataBlockKeys, Integer)()

                                   If (Not _names Is Nothing AndAlso _names.IsDirty) Then
                                       ' SizeDiff is read before Save is called on the same child;
                                       ' the three tables follow this order.
                                       tableSizeDiff.Add(DataBlockKeys.NameArray, _names.SizeDiff)
                                       _names.Save()
                                   End If
                                   If (Not _objectImports Is Nothing AndAlso _objectImports.IsDirty) Then
                                       tableSizeDiff.Add(DataBlockKeys.ImportArray, _objectImports.SizeDiff)
                                       _objectImports.Save()
                                   End If
                                   If (Not _objectExports Is Nothing AndAlso _objectExports.IsDirty) Then
                                       tableSizeDiff.Add(DataBlockKeys.ExportArray, _objectExports.SizeDiff)
                                       _objectExports.Save()
                                   End If

                                   ' Objects are processed whenever the view model exists, dirty
                                   ' or not; name changes are saved per export at once, while
                                   ' content changes are collected and passed in one UpdateObjects
                                   ' call, even when the list is empty.
                                   If Not _objects Is Nothing Then
                                       Dim updatedObjectsToEmpty As New List(Of UPK.Utils.Adapters.Updaters.Results.ObjectUpdateResult)()

                                       Dim updatedObjects As IEnumerable(Of UPK.Utils.Adapters.Updaters.Results.ObjectUpdateResult) = _objects.Save()
                                       For Each objectSizeDiff As UPK.Utils.Adapters.Updaters.Results.ObjectUpdateResult In updatedObjects
                                           If (objectSizeDiff.IsNameUpdated) Then
                                               objectSizeDiff.Adapter.ExportObject.UpdateAndSaveName(_package)
                                           End If

                                           If (objectSizeDiff.IsObjectUpdated) Then
                                               updatedObjectsToEmpty.Add(objectSizeDiff)
                                           End If
                                       Next

                                       ' Called even when no object content changed, in which case
                                       ' it receives an empty list.
                                       _package.Updater.UpdateObjects(updatedObjectsToEmpty)
                                   End If

                                   'Updates the package header
                                   If (tableSizeDiff.Any()) Then
                                       _package.Updater.UpdateTables(tableSizeDiff)
                                   End If

                                   ' An existing copy is deleted first, so each save replaces the
                                   ' previous copy.
                                   Dim copyFile As New FileInfo(copyFilename)
                                   If (copyFile.Exists) Then
                                       copyFile.Delete()
                                   End If

                                   _package.Updater.Write(copyFile)
                               End Sub)
                Me.Busyness.SetIdleness()

                ' Shown only after a successful write; it receives the full copy path and Close.
                ShowCreateCopyNotification(copyFilename)
            Catch ex As Exception
                ' Any failure, including in the table saves, is shown in a message box, and the
                ' copy notification is skipped.
                MessageBox.Show(ex.Message & Environment.NewLine & ex.StackTrace, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Finally
                Me.Busyness.SetIdleness()
            End Try
        End Function
    End Class
End Namespace
