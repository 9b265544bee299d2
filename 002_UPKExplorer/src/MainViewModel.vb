' Main window view model for an Unreal package explorer: it lets the user open a single package, a
' whole game folder, a folder to batch-scan or an FBX file, and shows the resulting screen as its
' Content. Each command shows a picker, marks the shared busyness service busy, does the heavy
' loading inside Task.Run, then resets busyness and asks WPF to re-query command states in a
' Finally block. Commands stay disabled until InitializeAsync has loaded the game profiles.
' ShowContentAsync is the hub: it puts a dialog or screen into Content and completes when that
' view model closes, so each flow awaits one step before building the next.
Imports System.ComponentModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Input
Imports Microsoft.Win32
Imports Microsoft.WindowsAPICodePack.Dialogs
Imports UPK.Explorer.Reports
Imports UPK.Explorer.Repositories
Imports UPK.Explorer.Services
Imports UPK.Explorer.Utils
Imports EVBENIA.Presentation
Imports EVBENIA.Presentation.Dialogs
Imports UPK.Utils
Imports UPK.Utils.Adapters
Imports UPK.Utils.ExternalStorages
Imports UPK.Utils.ExternalStorages.Packages
Imports UPK.Utils.GameProfiles
Imports UPK.Utils.ObjectDescriptors
Imports UPK.Utils.Packages

Public Class MainViewModel
    Inherits DialogDisplayerViewModelBase

    ''' <summary>
    ''' Created once with the view model and disposed in OnDispose together with the current
    ''' Content.
    ''' </summary>
    Private ReadOnly _progress As ProgressViewModel = New ProgressViewModel()

    ''' <summary>
    ''' When true, opening a package or game gathers and prints statistics instead of opening an
    ''' editor or content view.
    ''' </summary>
    Private _isDebug As Boolean
    ''' <summary>
    ''' Backing field for Content; the setter disposes whatever it held before it is replaced.
    ''' </summary>
    Private _content As DialogViewModelBase
    ''' <summary>
    ''' Set only after the game profiles and game manager load without throwing; every open
    ''' command's CanExecute requires it, so a failed initialization leaves them disabled for the
    ''' session.
    ''' </summary>
    Private _isInitialized As Boolean

    Public ReadOnly Property WorkingFolderPath As String
        Get
            Return My.Settings.WorkingFolder
        End Get
    End Property

    ''' <summary>
    ''' Requires both a saved path and an existing directory, so a working folder deleted after
    ''' being saved disables the package and game open commands again.
    ''' </summary>
    Public ReadOnly Property IsWorkingFolderSet As Boolean
        Get
            Return Not String.IsNullOrEmpty(My.Settings.WorkingFolder) AndAlso Directory.Exists(My.Settings.WorkingFolder)
        End Get
    End Property

    ''' <summary>
    ''' The profiles load in the background and are not awaited here, so the window appears at once
    ''' while commands stay disabled until _isInitialized turns true.
    ''' </summary>
    Public Sub New()
        MyBase.New(False)

        ' The field already defaults to False, so this assignment raises no change notification.
        IsDebug = False

        InitializeAsync().ConfigureAwait(False)
    End Sub

    Public ReadOnly Property Progress As ProgressViewModel
        Get
            Return _progress
        End Get
    End Property

    ''' <summary>
    ''' Holds the single screen or dialog shown in the main area; assigning the same instance again
    ''' does nothing and avoids disposing a live view model.
    ''' </summary>
    Public Property Content As Presentation.Dialogs.DialogViewModelBase
        Get
            Return _content
        End Get
        Set
            If ReferenceEquals(Value, _content) Then
                Return
            End If

            If _content IsNot Nothing Then
                _content.Dispose()
            End If

            _content = Value
            OnPropertyChanged("Content")
        End Set
    End Property

    Public Property IsDebug As Boolean
        Get
            Return _isDebug
        End Get
        Set
            If Value <> _isDebug Then
                _isDebug = Value
                OnPropertyChanged("IsDebug")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The three mode properties act like radio buttons: assigning False is ignored, and assigning
    ''' True switches Workspace.Mode through UpdateMode, which raises change events for all three so
    ''' the other two clear.
    ''' </summary>
    Public Property IsStandardMode As Boolean
        Get
            Return Workspace.Mode = Mode.Standard
        End Get
        Set
            If Value = IsStandardMode Then Return

            If Value Then
                UpdateMode(Mode.Standard)
            End If
        End Set
    End Property

    Public Property IsAdvancedMode As Boolean
        Get
            Return Workspace.Mode = Mode.Advanced
        End Get
        Set
            If Value = IsAdvancedMode Then Return

            If Value Then
                UpdateMode(Mode.Advanced)
            End If
        End Set
    End Property

    Public Property IsDevelopmentMode As Boolean
        Get
            Return Workspace.Mode = Mode.Development
        End Get
        Set
            If Value = IsDevelopmentMode Then Return

            If Value Then
                UpdateMode(Mode.Development)
            End If
        End Set
    End Property

    Public ReadOnly Property ShowOpenFBX As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Resolved from the service locator on every access rather than cached in a field.
    ''' </summary>
    Private ReadOnly Property Busyness As IBusynessService
        Get
            Return ServiceLocator.Instance.GetService(Of IBusynessService)()
        End Get
    End Property

    Protected Overrides Sub OnDispose()
        If _progress IsNot Nothing Then
            _progress.Dispose()
        End If

        If _content IsNot Nothing Then
            _content.Dispose()
        End If

        MyBase.OnDispose()
    End Sub

    ''' <summary>
    ''' Skips the update when the mode is unchanged; otherwise it stores the mode in Workspace,
    ''' notifies all three mode flags and saves it to settings as an integer, which InitializeAsync
    ''' reads back on the next start.
    ''' </summary>
    Private Sub UpdateMode(value As Mode)
        If Workspace.Mode = value Then Return

        Workspace.Mode = value

        OnPropertyChanged("IsStandardMode")
        OnPropertyChanged("IsAdvancedMode")
        OnPropertyChanged("IsDevelopmentMode")

        My.Settings.Mode = CInt(Workspace.Mode)
        My.Settings.Save()
    End Sub

    ''' <summary>
    ''' Shows vm as Content and returns a task that completes only when vm raises Closed. The
    ''' handler disposes vm, clears Content and sets the result, which is True in every case;
    ''' callers read the dialog's own state, such as IsCancelled, after awaiting.
    ''' </summary>
    Private Function ShowContentAsync(vm As DialogViewModelBase) As Task(Of Boolean)
        Dim taskCompletionSource = New TaskCompletionSource(Of Boolean)()

        AddHandler vm.Closed, Sub(sender, eventArgs)
                                  vm.Dispose()
                                  Content = Nothing
                                  taskCompletionSource.SetResult(True)
                                  taskCompletionSource = Nothing
                              End Sub

        Content = vm

        Return taskCompletionSource.Task
    End Function

    ''' <summary>
    ''' FBX loading needs no working folder, only an idle, initialized application.
    ''' </summary>
    Private Function OpenFBXFileCommandExecuteCanExecute() As Boolean
        Return Not Busyness.IsBusy AndAlso _isInitialized
    End Function

    ''' <summary>
    ''' Reads the chosen FBX file in the background purely to check that it parses; the parsed
    ''' object is discarded, and the user sees a success or error message box.
    ''' </summary>
    Private Async Function OpenFBXFileCommandExecuteAsync() As Task
        Dim dlg As OpenFileDialog = New OpenFileDialog()
        dlg.Title = "Select fbx file"

        ' The last folder is only reused when it still exists; the default extension is set only
        ' in that case.
        If String.IsNullOrEmpty(My.Settings.FBXFolder) = False AndAlso Directory.Exists(My.Settings.FBXFolder) Then
            dlg.InitialDirectory = My.Settings.FBXFolder
            dlg.DefaultExt = ".fbx"
        End If

        Dim extensions = New List(Of String)()
        dlg.Filter = "FBX file (*.fbx)|*.fbx|All files (*.*)|*.*"
        Dim result As Boolean? = dlg.ShowDialog()
        If result.GetValueOrDefault() = False Then Return

        Try
            Busyness.SetBusyness("Loading fbx...")

            Await Task.Run(Sub()
                               Dim f As FileInfo = New FileInfo(dlg.FileName)

                               ' The folder is remembered even if the parse below then fails.
                               My.Settings.FBXFolder = f.Directory.FullName
                               My.Settings.Save()

                               Dim fbx As UPK.Utils.FBX.FBXFile = New UPK.Utils.FBX.FBXFile()
                               fbx.Read(f)
                           End Sub)

            ' Busyness is reset before the success box so the UI is not shown as busy while the
            ' modal box is open; the Finally repeats the reset for the error path.
            Busyness.SetIdleness()
            MessageBox.Show("Fbx parsing ok", "Parsing fbx", MessageBoxButton.OK, MessageBoxImage.Information)
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error parsing fbx", MessageBoxButton.OK, MessageBoxImage.Error)
        Finally
            Busyness.SetIdleness()
            CommandManager.InvalidateRequerySuggested()
        End Try
    End Function

    ''' <summary>
    ''' Starts a new component selection for the same game instance without an id remapping output
    ''' file, so the component dialog appears again when several components are valid.
    ''' </summary>
    Private Sub ReOpenGame(gameInstance As Installations.GameInstance)
        OpenGameAsync(gameInstance, Nothing)
    End Sub

    Private Sub ClearRepositories()
        Workspace.Clear()
    End Sub

    ''' <summary>
    ''' Opens the package, reads its header with the game profile's platform and LZX recompression
    ''' setting, wraps it in an adapter with the shared object descriptors and registers that
    ''' adapter with the external storage resolver. Exceptions from reading the header propagate to
    ''' the caller, which sorts them into signature, unsupported and unexpected errors.
    ''' </summary>
    Private Function LoadPackage(fileInfo As FileInfo, packageFolder As IPackageFolder, externalStorageResolver As IExternalStorageResolver, gameProfile As IGame) As IPackageAdapter
        Dim packageAdapter As IPackageAdapter = Nothing
        Dim loadedPackage = UPKPackage.GetPackage(fileInfo, packageFolder)
        loadedPackage.ReadHeader(gameProfile.Platform, gameProfile.LZXrecompression)
        packageAdapter = New PackageAdapter(loadedPackage, Utils.GameProfiles.ObjectDescriptors, gameProfile)
        externalStorageResolver.RegisterPackage(packageAdapter)
        Return packageAdapter
    End Function

    ''' <summary>
    ''' Restores the saved mode first, then loads game profiles and initializes the game manager
    ''' with the profiles' package extensions on a worker thread. Profile parse errors do not stop
    ''' initialization; they are shown in an errors view afterwards, outside the Try, so that view
    ''' appears only after busyness is reset and commands are re-queried.
    ''' </summary>
    Public Async Function InitializeAsync() As Task
        Dim profileErrors As IReadOnlyDictionary(Of String, String) = Nothing

        Try
            UpdateMode(CType(My.Settings.Mode, Mode))
            Busyness.SetBusyness("Loading game profiles...")

            Await Task.Run(Sub()
                               profileErrors = Utils.GameProfiles.Initialize()
                               Installations.GameManager.Initialize(Utils.GameProfiles.PackageExtensions.Values)
                           End Sub)

            ' Reached only if both initialization calls return without throwing.
            _isInitialized = True
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error loading GameProfiles.xml", MessageBoxButton.OK, MessageBoxImage.Error)
        Finally
            Busyness.SetIdleness()
            ' Forces WPF to re-evaluate CanExecute now that _isInitialized may have changed;
            ' otherwise buttons stay disabled until the next input event.
            CommandManager.InvalidateRequerySuggested()
        End Try

        If profileErrors IsNot Nothing AndAlso profileErrors.Any() Then
            Await ShowContentAsync(CreateGameProfileErrorsViewModel(profileErrors))
        End If
    End Function

    ''' <summary>
    ''' Opening a package or a game additionally requires a valid working folder, unlike the folder
    ''' scan and FBX commands.
    ''' </summary>
    Private Function OpenCommandExecuteCanExecute() As Boolean
        Return Not Busyness.IsBusy AndAlso IsWorkingFolderSet AndAlso _isInitialized
    End Function

    Private Function OpenFolderTestCommandExecuteCanExecute() As Boolean
        Return Not Busyness.IsBusy AndAlso _isInitialized
    End Function

    ReadOnly _OpenFileCommand As ICommand = New AsyncRelayCommand(AddressOf OpenFileCommandExecuteAsync, AddressOf OpenCommandExecuteCanExecute)

    Public ReadOnly Property OpenFileCommand As ICommand
        Get
            Return _OpenFileCommand
        End Get
    End Property

    ''' <summary>
    ''' Lets the user pick a workspace folder, refusing one equal to the last package folder; on
    ''' success it saves the path, notifies both working folder properties and re-queries commands
    ''' because the open commands depend on IsWorkingFolderSet.
    ''' </summary>
    Private Sub SetWorkingFolderCommandExecute()
        Dim dlg As New CommonOpenFileDialog With {
            .Title = "Select workspace folder"
        }

        dlg.IsFolderPicker = True
        Dim result As CommonFileDialogResult = dlg.ShowDialog()

        If result = CommonFileDialogResult.Ok Then
            If dlg.FileName = My.Settings.PackageFolder Then
                MessageBox.Show("Working folder cannot be the same as package folder", "Warning!", MessageBoxButton.OK, MessageBoxImage.Warning)
                Return
            End If

            My.Settings.WorkingFolder = dlg.FileName
            My.Settings.Save()

            OnPropertyChanged(NameOf(WorkingFolderPath))
            OnPropertyChanged(NameOf(IsWorkingFolderSet))

            CommandManager.InvalidateRequerySuggested()
        End If
    End Sub
    Private ReadOnly _SetWorkingFolderCommand As ICommand = New RelayCommand(AddressOf SetWorkingFolderCommandExecute, AddressOf SetWorkingFolderCommandExecuteCanExecute)
    Public ReadOnly Property SetWorkingFolderCommand As ICommand
        Get
            Return _SetWorkingFolderCommand
        End Get
    End Property

    Private Function SetWorkingFolderCommandExecuteCanExecute() As Boolean
        Return Not Busyness.IsBusy
    End Function


    Private ReadOnly _OpenGameCommand As ICommand = New AsyncRelayCommand(AddressOf OpenGameCommandExecuteAsync, AddressOf OpenCommandExecuteCanExecute)
    Public ReadOnly Property OpenGameCommand As ICommand
        Get
            Return _OpenGameCommand
        End Get
    End Property

    Private ReadOnly _OpenFolderTestCommand As ICommand = New AsyncRelayCommand(AddressOf OpenFolderTestCommandExecuteAsync, AddressOf OpenFolderTestCommandExecuteCanExecute)
    Public ReadOnly Property OpenFolderTestCommand As ICommand
        Get
            Return _OpenFolderTestCommand
        End Get
    End Property

    Private ReadOnly _OpenFBXCommand As ICommand = New AsyncRelayCommand(AddressOf OpenFBXFileCommandExecuteAsync, AddressOf OpenFBXFileCommandExecuteCanExecute)
    Public ReadOnly Property OpenFBXCommand As ICommand
        Get
            Return _OpenFBXCommand
        End Get
    End Property

    Private Async Function OpenFileCommandExecuteAsync() As Task
        Dim dlg As OpenFileDialog = New OpenFileDialog()
        dlg.Title = "Select package"

        If String.IsNullOrEmpty(My.Settings.PackageFolder) = False AndAlso Directory.Exists(My.Settings.PackageFolder) Then
            dlg.InitialDirectory = My.Settings.PackageFolder
        End If

        Dim extensions = New List(Of String)()
        ' Builds a semicolon-separated wildcard list from the profile extensions; for example,
        ' extensions .upk and .xxx would give *.upk;*.xxx, used both as the filter label and as
        ' the filter pattern.
        Dim filter = String.Join(";"c, Utils.GameProfiles.PackageExtensions.Values.Select(Function(x) $"*{x}"))
        dlg.Filter = $"Unreal package ({filter})|{filter}|All files (*.*)|*.*"
        Dim result As Boolean? = dlg.ShowDialog()
        If result.GetValueOrDefault() = False Then Return

        Dim file As FileInfo = New FileInfo(dlg.FileName)
        ' The package folder is saved before loading, so it is remembered even when the package
        ' turns out to be invalid.
        My.Settings.PackageFolder = file.Directory.FullName
        My.Settings.Save()
        ' Set only when LoadPackage itself throws, so the generic catch can label the message as a
        ' package error rather than a general one.
        Dim packageLoadException As Boolean = False

        Try
            Dim adapter As IPackageAdapter = Nothing
            Dim packageFolder As IPackageFolder = Nothing
            ' Previously loaded content is cleared before detection, even if the user later
            ' cancels game selection.
            ClearRepositories()
            Dim profiles As IEnumerable(Of IGame) = New IGame() {}
            Busyness.SetBusyness("Detecting game...")
            ' Read on the UI thread before the background call so the worker uses the mode in
            ' force when the command started.
            Dim isDevelopmentMode = Workspace.Mode = Mode.Development
            Await Task.Run(Sub()
                               profiles = Utils.GameProfiles.GetGames(file, file.Directory, True, isDevelopmentMode)
                           End Sub)
            Busyness.SetIdleness()
            ' A single detected profile is used without a dialog; no profile or a cancelled dialog
            ' leaves selectedProfile Nothing and nothing is opened.
            Dim selectedProfile As IGame = Await SelectGameAsync(profiles)

            If selectedProfile IsNot Nothing Then
                ' The resolver and texture provider are rooted at the package's own directory; the
                ' provider here uses no duplicate id checks.
                Dim resolver As ExternalStorageResolver = New ExternalStorageResolver(file.Directory, selectedProfile)
                Dim textureProvider = New TextureRepositoryProvider(resolver, DuplicateIdCheckMode.None, True, Nothing)
                Await Task.Run(Sub()
                                   If selectedProfile IsNot Nothing Then
                                       packageFolder = selectedProfile.CreateDefaultPackageFolder()
                                       ' From here on the game owned by the package folder's
                                       ' component is used, not the profile returned by the
                                       ' selection.
                                       selectedProfile = packageFolder.GameComponent.Game

                                       ' In debug mode the package is only scanned for statistics;
                                       ' no adapter is created, so the editor below is not opened.
                                       If IsDebug Then
                                           Dim stats = New Stats()
                                           UPK.Utils.Debug.CurrentDebugLevel.Value = UPK.Utils.Debug.DebugLevel.None
                                           DebugPackages.ScanPackage(file, stats, packageFolder, resolver, selectedProfile.Platform)

                                           If IsDebug Then
                                               stats.Print()
                                           End If
                                       Else
                                           Try
                                               adapter = LoadPackage(file, packageFolder, resolver, selectedProfile)
                                           Catch ex As Exception
                                               packageLoadException = True
                                               ' Rethrown so the awaited Task.Run faults and the
                                               ' outer catch reports the error; the flag set just
                                               ' before picks the dialog title.
                                               Throw
                                           End Try

                                           If adapter IsNot Nothing Then
                                               textureProvider.RegisterPackageTextures(adapter, packageFolder.GameComponent)
                                           End If
                                       End If
                                   End If
                               End Sub)

                ' Textures registered from the package are loaded after the package load finishes,
                ' in a second background step.
                Await Task.Run(Sub()
                                   textureProvider.LoadTextures(False)
                               End Sub)

                ' The editor opens only when a package was actually loaded; awaiting it keeps this
                ' command running until the editor closes.
                If adapter IsNot Nothing AndAlso packageFolder IsNot Nothing Then
                    Dim packageEditor = New Packages.MainViewModel(adapter, True, packageFolder.GameComponent, resolver, Nothing, Me, textureProvider)
                    Await ShowContentAsync(packageEditor).ConfigureAwait(False)
                End If
            End If
        Catch ex As InvalidPackageSignatureException
            MessageBox.Show("This file is not an actual UE3 package file" & Environment.NewLine & ex.Message, "Not a UE3 package", MessageBoxButton.OK, MessageBoxImage.Information)
        Catch ex As NotSupportedException
            MessageBox.Show(ex.Message, "Package not supported", MessageBoxButton.OK, MessageBoxImage.Information)
        Catch ex As Exception
            If packageLoadException Then
                MessageBox.Show($"{ex.GetType().Name}: {ex.Message}{Environment.NewLine}{ex.StackTrace}", "Unexpected package error", MessageBoxButton.OK, MessageBoxImage.Error)
            Else
                MessageBox.Show($"{ex.GetType().Name}: {ex.Message}{Environment.NewLine}{ex.StackTrace}", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            End If
        Finally
            Busyness.SetIdleness()
            CommandManager.InvalidateRequerySuggested()
        End Try
    End Function

    ''' <summary>
    ''' Scans every package file under a chosen folder and shows a report. The user first picks a
    ''' platform and a scan type; cancelling either returns, and the Finally still resets busyness
    ''' and re-queries commands.
    ''' </summary>
    Private Async Function OpenFolderTestCommandExecuteAsync() As Task
        Dim dlg As CommonOpenFileDialog = New CommonOpenFileDialog()
        dlg.Title = "Select folder to scan"

        If String.IsNullOrEmpty(My.Settings.PackageFolder) = False AndAlso Directory.Exists(My.Settings.PackageFolder) Then
            dlg.DefaultDirectory = My.Settings.PackageFolder
            dlg.InitialDirectory = My.Settings.PackageFolder
        End If

        dlg.IsFolderPicker = True
        Dim result As CommonFileDialogResult = dlg.ShowDialog()
        If result <> CommonFileDialogResult.Ok Then Return

        Try
            Dim packageFiles As IEnumerable(Of FileInfo) = New FileInfo() {}
            Dim results = New List(Of PackageScanResult)()
            Dim selectOptionsViewModel = New Dialogs.SelectPlatformViewModel()

            Await ShowDialogAsync(selectOptionsViewModel)
            If selectOptionsViewModel.IsCancelled Then Return
            Dim scanTypeViewModel = New Dialogs.SelectScanTypeViewModel()
            Await ShowDialogAsync(scanTypeViewModel)

            If scanTypeViewModel.IsCancelled Then
                Return
            End If

            ' Busyness is set from the worker thread here, with the file count as the progress
            ' total once files are listed.
            Await Task.Run(Sub()
                               Busyness.SetBusyness("Loading...")
                               Dim folder As New DirectoryInfo(dlg.FileName)
                               packageFiles = Installations.GameManager.GetPackageFiles(folder, True)
                               Busyness.SetBusyness("Analyzing packages", packageFiles.Count)

                               For i = 0 To packageFiles.Count - 1
                                   Dim packageFile = packageFiles(i)

                                   Dim relativeFileName = packageFile.GetRelativePath(dlg.FileName)
                                   Busyness.SetProgress(i, relativeFileName)
                                   ' Each package is scanned independently against the chosen scan
                                   ' type and platform, and its result is collected in order.
                                   results.Add(DebugPackages.ScanPackage(folder, packageFile, scanTypeViewModel.GetValue(), selectOptionsViewModel.SelectedPlatform))

                                   ' Cancellation is checked after each package, so the results
                                   ' may be shorter than the file list; with 120 files cancelled
                                   ' after 37 the report reads 37/120 package(s) were scanned.
                                   If Busyness.IsCancelling Then Exit For
                               Next
                           End Sub)

            Busyness.SetIdleness()

            ' The report is shown whenever files were found, even if scanning was cancelled
            ' partway.
            If packageFiles.Any() Then
                Await ShowContentAsync(CreatePackageScanResultViewModel(results, packageFiles.Count()))
            Else
                MessageBox.Show("No packages were found in these folders", "No packages", MessageBoxButton.OK, MessageBoxImage.Information)
            End If
        Catch ex As Exception
            MessageBox.Show($"{ex.GetType().Name}: {ex.Message}{Environment.NewLine}{ex.StackTrace}", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        Finally
            Busyness.SetIdleness()
            CommandManager.InvalidateRequerySuggested()
        End Try
    End Function

    ''' <summary>
    ''' Lets the user pick a game folder, detects matching game profiles, lets them choose one,
    ''' loads its id remappings and builds a game instance. It then warns about unknown games or
    ''' missing folders and either opens the game or, when a known game lacks a remapping file and
    ''' the user agrees, opens it in remapping generation mode.
    ''' </summary>
    Private Async Function OpenGameCommandExecuteAsync() As Task
        Dim dlg As CommonOpenFileDialog = New CommonOpenFileDialog()
        dlg.Title = "Select game folder"

        If String.IsNullOrEmpty(My.Settings.GameFolder) = False AndAlso Directory.Exists(My.Settings.GameFolder) Then
            dlg.DefaultDirectory = My.Settings.GameFolder
            dlg.InitialDirectory = My.Settings.GameFolder
        End If

        dlg.IsFolderPicker = True
        Dim result As CommonFileDialogResult = dlg.ShowDialog()
        If result <> CommonFileDialogResult.Ok Then Return
        Dim folder As DirectoryInfo = New DirectoryInfo(dlg.FileName)
        ' The chosen folder is saved before detection, so it is offered again next time even if no
        ' game is found.
        My.Settings.GameFolder = folder.FullName
        My.Settings.Save()
        Dim gameInfos As IEnumerable(Of IGame) = New IGame() {}
        Busyness.SetBusyness("Detecting game...")
        Try
            Await Task.Run(Sub()
                               gameInfos = Utils.GameProfiles.DetectGame(folder, False, True, Nothing)
                           End Sub)
        Finally
            Busyness.SetIdleness()
        End Try

        If gameInfos.Any = False Then
            MessageBox.Show("No package files found", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Return
        End If

        Dim selectedGame As IGame = Await SelectGameAsync(gameInfos)
        If selectedGame Is Nothing Then Return

        ' Remappings are looked up from the selected profile's file and loaded into it before the
        ' game instance is built.
        Dim remappings = IdRemappingsManager.GetIdRemappingsFile(selectedGame.FileInfo)
        selectedGame.LoadIdRemappings(remappings)

        Dim gameInstance = Installations.GameInstance.Create(folder, selectedGame)

        ' Only one of these three warnings is shown; the unknown game warning applies only when
        ' detection found exactly one profile.
        If selectedGame.IsUnknownGame AndAlso gameInfos.Count = 1 Then
            MessageBox.Show($"Unknown game detected. Package version {selectedGame.PackageFileVersion}, Licensee version {selectedGame.PackageLicenseeVersion}" &
                Environment.NewLine & "Generating texture packs is not recommended until this game is added to the game descriptor",
                "Warning", MessageBoxButton.OK, MessageBoxImage.Warning)
        ElseIf gameInstance.ValidComponents.Any() = False Then
            Dim folderName = gameInstance.MainGame.MissingFolders.FirstOrDefault()
            MessageBox.Show($"{folderName} does not exist." & Environment.NewLine &
                            $"{selectedGame.DisplayName} not detected. Please select the correct game folder", "Invalid game folder", MessageBoxButton.OK, MessageBoxImage.Warning)
        ElseIf gameInstance.InValidComponents.Any() Then
            Dim missingFolders = gameInstance.GetMissingFolderPaths(folder.Name)
            Dim errorsDialog = ErrorsViewModel.CreateMissingDLCFolderErrorDialog(selectedGame.DisplayName, missingFolders)
            Await ShowContentAsync(errorsDialog)
        End If

        CommandManager.InvalidateRequerySuggested()

        ' Opening stops when the main game or every component is invalid, after the relevant
        ' warning above.
        If gameInstance.MainGame.IsValid = False OrElse gameInstance.ValidComponents.Any() = False Then
            Return
        Else
            Dim showSelectIdRemappingsDialog As Boolean = False
            Dim outputIdRemappings As FileInfo = Nothing

            ' Known games without loaded remappings get the option to generate the file: OK sets
            ' outputIdRemappings, which switches OpenGameAsync into generation mode, and Cancel
            ' stops opening the game.
            If selectedGame.IsUnknownGame = False AndAlso selectedGame.IdRemappings Is Nothing Then
                outputIdRemappings = IdRemappingsManager.GetRemappingFileInfo(selectedGame.FileInfo, False)
                Dim generateRemappingsAnswer = MessageBox.Show($"{outputIdRemappings.Name} not found for this game profile." & Environment.NewLine &
                                              $"Click ok to generate it.", "Id remappings", MessageBoxButton.OKCancel, MessageBoxImage.Warning)
                If generateRemappingsAnswer = MessageBoxResult.Cancel Then
                    showSelectIdRemappingsDialog = True
                End If
            End If

            If showSelectIdRemappingsDialog Then
                Return
            End If

            Await OpenGameAsync(gameInstance, outputIdRemappings)
        End If
    End Function

    Private Class PackageDirectory
        Public ProfileFolder As IPackageFolder
        Public Directory As DirectoryInfo
    End Class

    ''' <summary>
    ''' Returns Nothing for a null or empty list and the only game without a dialog when there is
    ''' exactly one; otherwise the user picks a component and its game is returned, or Nothing if
    ''' they cancel.
    ''' </summary>
    Private Async Function SelectGameAsync(games As IEnumerable(Of IGame)) As Task(Of IGame)
        Dim selectedGame As IGameComponent
        If games Is Nothing OrElse games.Any() = False Then Return Nothing
        If games.Count = 1 Then Return games.First()

        Dim dlg As New Dialogs.SelectGameComponentViewModel(games, True)
        Await ShowContentAsync(dlg)
        If dlg.IsCancelled Then Return Nothing
        selectedGame = dlg.SelectedComponent.Value
        Return selectedGame.Game
    End Function

    ''' <summary>
    ''' Chooses which valid component to open and how duplicate texture ids are checked, then loads
    ''' it through OpenFolderAsync. A component dialog is shown only when more than one component is
    ''' valid and no remapping file is being generated; in generation mode the first valid component
    ''' is used.
    ''' </summary>
    Private Async Function OpenGameAsync(gameInstance As Installations.GameInstance, outputIdRemappings As FileInfo) As Task
        Dim cancelled As Boolean = False
        Dim component As IGameComponent = gameInstance.ValidComponents.First().Component
        Dim game = component.Game

        If gameInstance.ValidComponents.Count > 1 AndAlso outputIdRemappings Is Nothing Then
            Dim dlg As Dialogs.SelectGameComponentViewModel = New Dialogs.SelectGameComponentViewModel(gameInstance.ValidComponents.Select(Function(x) x.Component).ToArray(), False)
            Await ShowContentAsync(dlg)
            If dlg.IsCancelled Then
                cancelled = True
            Else
                component = dlg.SelectedComponent.Value
            End If
        End If

        If cancelled Then Return
        cancelled = False
        Dim checkForDuplicate = DuplicateIdCheckMode.None

        ' For a normal open of a known game, only Development mode asks for a duplicate check
        ' mode, and other modes keep None; generating remappings or opening an unknown game always
        ' uses the image data checksum check.
        If outputIdRemappings Is Nothing AndAlso game.IsUnknownGame = False Then
            Select Case Workspace.Mode
                Case Mode.Development
                    Dim dlg As New Dialogs.SelectDuplicateIdCheckViewModel
                    Await ShowContentAsync(dlg)
                    checkForDuplicate = dlg.GetValue
                    cancelled = dlg.IsCancelled
            End Select
        Else
            checkForDuplicate = DuplicateIdCheckMode.ImageDataCheckSum
        End If

        If cancelled Then Return
        Await OpenFolderAsync(gameInstance, component, gameInstance.GameDir,
                              checkForDuplicate, outputIdRemappings)
    End Function

    ''' <summary>
    ''' Loads every package of the component's folders into adapters, registers their textures and
    ''' collects per-package errors, showing progress and honouring cancellation. It then either
    ''' writes an id remapping file and stops, builds remappings in memory for unknown games, or
    ''' loads textures and shows the game content view. Any exception is reported in one message box
    ''' and busyness is always reset.
    ''' </summary>
    Private Async Function OpenFolderAsync(gameInstance As Installations.GameInstance, gameComponent As IGameComponent, gameDirectory As DirectoryInfo,
                                            duplicateIdCheckMode As DuplicateIdCheckMode, outputIdRemappings As FileInfo) As Task
        Try
            Dim directoryPath = gameDirectory.FullName
            Dim directory = New DirectoryInfo(directoryPath)
            Dim list = New List(Of IPackageAdapter)()
            Dim errors = New Dictionary(Of String, String)()
            Dim packageCount As Integer = 0

            Dim externalStorageResolver As ExternalStorageResolver = New ExternalStorageResolver(directory, gameComponent.Game)

            ' The third argument is True when generating a remapping file or opening an unknown
            ' game, the two cases that build remappings below.
            Dim textureProvider = New TextureRepositoryProvider(externalStorageResolver, duplicateIdCheckMode,
                                                                outputIdRemappings IsNot Nothing OrElse gameComponent.Game.IsUnknownGame, directory)
            Dim watch = New Stopwatch()
            watch.Start()

            Await Task.Run(Sub()
                               Dim loadingMessage = If(IsDebug, "Analysing packages...", "Loading packages...")
                               Dim packageFolders As IEnumerable(Of IPackageFolder) = New IPackageFolder() {}

                               ' Generation mode loads all of the game's folders so the remapping
                               ' file covers every package, not only the selected component's.
                               If outputIdRemappings Is Nothing Then
                                   packageFolders = gameComponent.PackageFolders
                               Else
                                   packageFolders = gameComponent.Game.AllFolders
                               End If

                               ' Files are counted before loading so the progress bar has its
                               ' total; the same count later appears in the error summary.
                               packageCount = packageFolders.Sum(Function(x) Installations.GameManager.GetPackageFileCount(x.GetAllDirectories(directory), gameComponent.Game))
                               Busyness.SetBusyness(loadingMessage, packageCount)
                               ' Repositories are cleared on the worker thread just before
                               ' loading, so packages from a previous game do not mix with this
                               ' one.
                               ClearRepositories()

                               Dim stats = New Stats()
                               Dim counter As Integer = 0
                               ' Outside Development mode progress is reported about 400 times in
                               ' all: 1000 packages give 2.5, which CInt rounds to 2, so every
                               ' second package updates; 100 packages give 0.25, rounded to 0 and
                               ' raised to 1 by Math.Max.
                               Dim limit As Integer = Math.Max(1, CInt(packageCount / 400))

                               For Each pair In packageFolders
                                   Dim relativeFolders = pair.GetAllDirectories(directory)

                                   For Each folder In relativeFolders
                                       ' Files the game profile marks as excluded are dropped
                                       ' before loading and are never reported as errors.
                                       Dim packageFiles = Installations.GameManager.GetPackageFiles(folder, False).Where(Function(x) gameComponent.Game.IsExcludedFile(x) = False).ToArray()

                                       For i = 0 To packageFiles.Count - 1
                                           Dim packageFile As FileInfo = packageFiles(i)

                                           If Workspace.Mode = Mode.Development Then
                                               Busyness.SetProgress(counter, packageFile.GetRelativePath(directoryPath))
                                           ElseIf counter Mod limit = 0 Then
                                               Busyness.SetProgress(counter, Nothing)
                                           End If

                                           Dim adapter As IPackageAdapter = Nothing

                                           Try
                                               adapter = LoadPackage(packageFile, pair, externalStorageResolver, gameComponent.Game)

                                               ' A known game's package that has no entry in the
                                               ' loaded remappings is still loaded but recorded
                                               ' with a warning suggesting the remapping file be
                                               ' regenerated.
                                               If outputIdRemappings Is Nothing AndAlso gameComponent.Game.IsUnknownGame = False AndAlso adapter.IdRemappings Is Nothing Then
                                                   Dim outputRemappingsFilePath = IdRemappingsManager.GetRemappingFileInfo(gameComponent.Game.FileInfo, False)
                                                   errors.Add(adapter.RelativePathFileName, $"Warning: Package not found in {outputRemappingsFilePath.Name}. Re-generating Id remapping file might be necessary.")
                                               End If
                                           Catch ex As InvalidPackageSignatureException
                                           Catch ex As NotSupportedException
                                               Dim key = PackageFolder.GetPackageRelativePathName(directory, packageFile)
                                               errors.Add(key, $"Package not supported: {ex.Message}")
                                           Catch ex As Exception
                                               Dim key = PackageFolder.GetPackageRelativePathName(directory, packageFile)
                                               errors.Add(key, $"Unexpected package error {ex.GetType().Name}: {ex.Message}")
                                           End Try

                                           If adapter IsNot Nothing Then
                                               textureProvider.TryRegisterPackageTextures(adapter, pair.GameComponent, errors)
                                               list.Add(adapter)
                                               ' Debug mode gathers the statistics printed once loading ends.
                                               If IsDebug Then stats.RegisterPackage(adapter, externalStorageResolver)
                                               ' Each adapter's cache is cleared right after its
                                               ' textures are registered and statistics are taken.
                                               adapter.ClearCache()

                                           End If

                                           ' The counter advances for every file, including failed
                                           ' ones, so progress always reaches the counted total.
                                           counter += 1

                                           ' Cancellation is checked after each package and ends
                                           ' the current folder loops.
                                           If Busyness.IsCancelling Then Exit For
                                       Next

                                       If Busyness.IsCancelling Then Exit For
                                   Next
                               Next

                               ' The final message is replaced only after a complete, non-empty
                               ' load; SetBusyness without a count keeps the loading text while
                               ' the next steps run.
                               If Busyness.IsCancelling = False AndAlso packageCount > 0 Then
                                   If IsDebug Then
                                       stats.Print()
                                   Else
                                       Busyness.SetBusyness(loadingMessage)
                                   End If
                               End If
                           End Sub)

            watch.Stop()
            Dim loadingMs = watch.ElapsedMilliseconds
            Busyness.SetIdleness()

            ' Errors are shown before continuing, and the flow resumes only after that view is
            ' closed.
            If errors.Any Then
                Await ShowContentAsync(CreatePackageErrorsViewModel(errors, packageCount))
            End If

            ' Generation mode loads all textures, builds the mapping from the texture repository
            ' and loaded adapters, writes it as XML, creating the folder if needed, clears the
            ' repositories and asks the user to reopen the game; no content view is shown.
            If outputIdRemappings IsNot Nothing Then
                Busyness.SetBusyness("Generating Id remappings...")
                Await Task.Run(Sub()
                                   textureProvider.LoadTextures(True)
                                   Dim mapping = IdRemappingsManager.CreateMapping(textureProvider.TextureRepository, list)
                                   If Not outputIdRemappings.Directory.Exists Then
                                       outputIdRemappings.Directory.Create()
                                   End If

                                   mapping.ToXmlFile(outputIdRemappings.FullName)
                                   ClearRepositories()
                               End Sub)

                list.ForEach(Sub(x) x.ClearCache())
                Busyness.SetIdleness()
                MessageBox.Show($"{outputIdRemappings.Name} has been generated." & Environment.NewLine &
                                "Please re-open the game.", "Id remappings", MessageBoxButton.OK, MessageBoxImage.Information)
                Return
            End If

            Dim reload = True

            ' Unknown games get remappings built in memory and loaded into the game profile, and
            ' the repository ids are rebuilt; reload is cleared so the final LoadTextures call
            ' below passes False after textures were already loaded here.
            If gameComponent.Game.IsUnknownGame Then
                'Await for unknown games
                Busyness.SetBusyness("Generating Id remappings...")
                Await Task.Run(Sub()
                                   textureProvider.LoadTextures(True)
                                   Dim mapping = IdRemappingsManager.CreateMapping(textureProvider.TextureRepository, list)
                                   gameComponent.Game.LoadIdRemappings(mapping)
                                   textureProvider.TextureRepository.RebuildIds()
                                   reload = False
                               End Sub)

                Busyness.SetIdleness()
            End If

            watch.Restart()
            Await Task.Run(Sub()
                               textureProvider.LoadTextures(reload)
                           End Sub)

            watch.Stop()
            Dim ms = watch.ElapsedMilliseconds
            list.ForEach(Sub(x) x.ClearCache())

            ' Nothing is shown when no package loaded. The content view is awaited, and once it
            ' closes a game with more than one valid component goes back to component selection.
            If list.Any() Then
                Dim vm As New GameContentViewModel(gameInstance, list, externalStorageResolver, gameComponent, textureProvider, Me)
                Await ShowContentAsync(vm)

                If gameInstance.ValidComponents.Count > 1 Then
                    ReOpenGame(gameInstance)
                End If
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message & Environment.NewLine & ex.StackTrace, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        Finally
            Busyness.SetIdleness()
            CommandManager.InvalidateRequerySuggested()
        End Try
    End Function

    ''' <summary>
    ''' Produces a title such as 37/120 package(s) were scanned, where the first number is the count
    ''' of results and the second the number of files found.
    ''' </summary>
    Public Shared Function CreatePackageScanResultViewModel(scanResult As IEnumerable(Of PackageScanResult), packageCount As Integer) As PackageScanReportViewModel
        Return New PackageScanReportViewModel($"{scanResult.Count()}/{packageCount} package(s) were scanned", scanResult)
    End Function

    ''' <summary>
    ''' Produces a title such as 3/250 package(s) with error from the number of error entries and
    ''' the total package count.
    ''' </summary>
    Public Shared Function CreatePackageErrorsViewModel(packageErrors As IReadOnlyDictionary(Of String, String), packageCount As Integer) As ErrorsViewModel
        Return New ErrorsViewModel($"{packageErrors.Count}/{packageCount} package(s) with error", "Package", "Error", packageErrors)
    End Function

    ''' <summary>
    ''' Produces a title such as 2 invalid game profile(s) were not loaded from the number of
    ''' profile error entries.
    ''' </summary>
    Public Shared Function CreateGameProfileErrorsViewModel(profileErrors As IReadOnlyDictionary(Of String, String)) As ErrorsViewModel
        Return New ErrorsViewModel($"{profileErrors.Count} invalid game profile(s) were not loaded", "Package", "Error", profileErrors)
    End Function
End Class
