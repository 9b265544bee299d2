' A texture-pack screen that matches textures inside the loaded packages against DDS files found
' in the workspace import folder, then lists each match with any import problem. A refresh fills
' the shared state (`_packages`, `_textureExports`, `_canExport` and the two export directories),
' and both actions read it. Export writes TFC data and a mapping file into the texture-pack export
' folder. Inject writes the DDS data into a "_copy" of the first package. `Initialize` must run
' the refresh before either action can be used. Each action clears `_canExport` when it finishes,
' so another refresh is needed before running one again.
Imports UPK.Explorer.Utils
Imports UPK.Explorer.Services
Imports UPK.Explorer.Dialogs
Imports UPK.Utils
Imports UPK.Utils.Adapters
Imports UPK.Utils.GameProfiles
Imports EVBENIA.Presentation
Imports EVBENIA.Presentation.Dialogs
Imports System.Windows
Imports System.Windows.Input
Imports System.IO
Imports UPK.Utils.TexturePacks
Imports UPK.Utils.Images
Imports UPK.Utils.TexturePacks.TFCs
Imports UPK.Utils.Adapters.Updaters
Imports UPK.Utils.Adapters.Objects.Textures
Namespace TexturePacks
''' <summary>
''' Items are `DDSSummaryViewModel` entries keyed by qualified texture id. Selecting one creates a
''' `DDSViewModel` detail through `CreateDetail`.
''' </summary>
Public Class MainViewModel
    Inherits FilteredCollectionViewModelBase(Of DDSSummaryViewModel, DDSViewModel)

#Region "Fields"
    Private ReadOnly _dialogDisplayer As IDialogDisplayer
    ''' <summary>
    ''' Every package handed in. Refresh scans all of them, and `InjectAsync` only ever uses the
    ''' first one.
    ''' </summary>
    Private ReadOnly _allPackages As IEnumerable(Of IPackageAdapter)
    ''' <summary>
    ''' The subset of `_allPackages` holding at least one texture with a matching DDS file. Each
    ''' package appears at most once, and the list is rebuilt on every refresh.
    ''' </summary>
    Private ReadOnly _packages As New List(Of IPackageAdapter)
    Private ReadOnly _gameComponent As IGameComponent
    Private ReadOnly _repoProvider As ITextureRepositoryProvider
    ''' <summary>
    ''' Exposed to the view through `IsSinglePackage`. The export and inject paths in this class do
    ''' not read it.
    ''' </summary>
    Private ReadOnly _isSinglePackage As Boolean
    Private ReadOnly _closeAction As Action
    Private _packageNames As IEnumerable(Of String)
    ''' <summary>
    ''' True after a refresh only when some package matched a DDS file. Both export and inject set
    ''' it back to False, which disables their commands until the next refresh.
    ''' </summary>
    Private _canExport As Boolean
    Private _packageExportDirectory As DirectoryInfo
    Private _texturePackExportDirectory As DirectoryInfo
    ''' <summary>
    ''' One entry per qualified texture id, holding the DDS file, the package texture and the
    ''' package folder. When several packages contain the same id, the first package scanned wins.
    ''' </summary>
    Private _textureExports As New Dictionary(Of String, TextureExport)
#End Region

    ''' <summary>
    ''' `packages`, `repoProvider` and `dialogDisplayer` are checked for Nothing here.
    ''' `gameComponent` and `closeAction` are stored as given.
    ''' </summary>
    Public Sub New(ByVal isSinglePackage As Boolean, ByVal packages As IEnumerable(Of IPackageAdapter), ByVal gameComponent As IGameComponent, ByVal repoProvider As ITextureRepositoryProvider, ByVal dialogDisplayer As IDialogDisplayer, ByVal closeAction As Action)
        If packages Is Nothing Then Throw New ArgumentNullException(NameOf(packages))
        If repoProvider Is Nothing Then Throw New ArgumentNullException(NameOf(repoProvider))
        If dialogDisplayer Is Nothing Then Throw New ArgumentNullException(NameOf(dialogDisplayer))

        _allPackages = packages
        _repoProvider = repoProvider
        _dialogDisplayer = dialogDisplayer
        _isSinglePackage = isSinglePackage
        _gameComponent = gameComponent
        _closeAction = closeAction
    End Sub

#Region "Commands"

    ''' <summary>
    ''' `CanExecute` reads `_canExport` and the busy flag, so the button state only changes when WPF
    ''' requeries. `RefreshCommandExecuteAsync` triggers that requery in its `Finally`.
    ''' </summary>
    Private ReadOnly _ExportTFCCommand As ICommand = New AsyncRelayCommand(AddressOf ExportTFCCommandExecuteAsync, AddressOf ExportCommandCanExecute)
    Public ReadOnly Property ExportTFCCommand As ICommand
        Get
            Return _ExportTFCCommand
        End Get
    End Property

    Private ReadOnly _RefreshCommand As ICommand = New AsyncRelayCommand(AddressOf RefreshCommandExecuteAsync, AddressOf RefreshCommandCanExecute)
    Public ReadOnly Property RefreshCommand As ICommand
        Get
            Return _RefreshCommand
        End Get
    End Property

    ''' <summary>
    ''' Shares the `_canExport` gate with export, so injection is offered only after a refresh found
    ''' matching textures.
    ''' </summary>
    Private ReadOnly _InjectTexturesCommand As ICommand = New AsyncRelayCommand(AddressOf InjectTexturesCommandExecuteAsync, AddressOf InjectTexturesCommandCanExecute)
    Public ReadOnly Property InjectTexturesCommand As ICommand
        Get
            Return _InjectTexturesCommand
        End Get
    End Property

#End Region

#Region "Properties"
    Public ReadOnly Property IsSinglePackage As Boolean
        Get
            Return _isSinglePackage
        End Get
    End Property

    Public ReadOnly Property PackageNames As IEnumerable(Of String)
        Get
            Return _packageNames
        End Get
    End Property

    ''' <summary>
    ''' Counts `_packageNames`, which refresh sets to an empty array first and then to the matched
    ''' package names.
    ''' </summary>
    Public ReadOnly Property PackageCount As Integer
        Get
            Return PackageNames.Count
        End Get
    End Property

#End Region
    Public Overrides Sub Initialize()
        ' The returned task is not awaited. `Initialize` returns at the first `Await` while the
        ' refresh keeps going.
        RefreshCommandExecuteAsync()
    End Sub

#Region "Command handlers"

    Private Function RefreshCommandCanExecute() As Boolean
        Return Not Busyness.IsBusy
    End Function

    Private Function ExportCommandCanExecute() As Boolean
        Return _canExport AndAlso Not Busyness.IsBusy
    End Function

    ''' <summary>
    ''' The dialog task is not awaited. The dialog is handed `_closeAction` so it can close this
    ''' screen.
    ''' </summary>
    Private Sub ShowCreateCopyNotification(ByVal packagName As String)

        _dialogDisplayer.ShowDialogAsync(New SaveCopyNotificationViewModel(packagName, _closeAction))

    End Sub

    Private Function InjectTexturesCommandCanExecute() As Boolean
        Return _canExport AndAlso Not Busyness.IsBusy
    End Function

#End Region

#Region "Methods"

    Private Class TextureExport
        Public Property Key As String
        Public Property DDSFileInfo As FileInfo
        Public Property Texture As ITexture2DAdapter
        Public Property PackageFolder As IPackageFolder
    End Class

    ''' <summary>
    ''' `RefreshAsync` runs on the thread pool. The code after the `Await` selects the first loaded
    ''' item, or Nothing when the list is empty.
    ''' </summary>
    Private Async Function RefreshCommandExecuteAsync() As Task
        Try
            Busyness.SetBusyness("Refreshing...")
            Await Task.Run(AddressOf RefreshAsync)
            SelectedItem = Items.FirstOrDefault
        Catch ex As Exception
            MessageBox.Show(ex.Message & Environment.NewLine & ex.StackTrace, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        Finally
            ' Makes WPF re-evaluate every command's `CanExecute`, so the new `_canExport` value
            ' enables or disables export and inject.
            CommandManager.InvalidateRequerySuggested()
            Busyness.SetIdleness()
        End Try
    End Function

    ''' <summary>
    ''' Clears the previous results, loads the texture repository if needed, then scans each package
    ''' for textures that have a DDS file. It ends by publishing the summaries sorted with errors
    ''' first.
    ''' </summary>
    Private Async Function RefreshAsync() As Task
        Try
            LoadItems({})
            Workspace.Clear()
            _packages.Clear()
            _textureExports.Clear()

            ' Raising the change here empties the package list in the view while the scan runs.
            _packageNames = {}
            OnPropertyChanged("PackageNames")
            OnPropertyChanged("PackageCount")

            ' The repository is loaded only once per provider. Later refreshes reuse it and show
            ' no load-error dialog.
            If Not _repoProvider.IsLoaded Then
                Dim errors = _repoProvider.Load()
                If errors.Any Then
                    Dim errorViewModel As New ErrorsViewModel($"{errors.Count} package(s) with error", "Package", "Error", errors)
                    Await _dialogDisplayer.ShowDialogAsync(errorViewModel)
                End If

                ' Puts the refresh message back after the error dialog has been shown.
                Busyness.SetBusyness("Refreshing...")
            End If

            ' A lookup from qualified texture id to DDS file. Only ids present in it are analyzed.
            Dim ddsFiles = Workspace.GetImportTextures(_gameComponent, _repoProvider.TextureRepository)
            Dim importInfos As New Dictionary(Of String, TextureImportInfo)
            Dim ddsLoadErrors As New Dictionary(Of String, String)

            Busyness.SetBusyness("Analyzing packages...", _allPackages.Count)
            For i As Integer = 0 To _allPackages.Count - 1
                Dim p = _allPackages(i)
                Dim added = False
                Dim qualifiedIds = p.GetTextures().Select(Function(x) x.Id).ToArray
                For Each qualifiedId In qualifiedIds
                    If ddsFiles.ContainsKey(qualifiedId) Then
                        Try
                            ' Each id is analyzed once across all packages. An id that already
                            ' failed sits in `ddsLoadErrors`, so it is not retried for a later
                            ' package.
                            If Not importInfos.ContainsKey(qualifiedId) AndAlso Not ddsLoadErrors.ContainsKey(qualifiedId) Then
                                Dim info = New TextureImportInfo With {.DDSFileInfo = ddsFiles.Item(qualifiedId)}
                                Dim textureInfo = DDSFile.StubFromFile(info.DDSFileInfo, True)
                                info.DDSTextureInfo = textureInfo
                                Dim texture = p.GetTextures.FirstOrDefault(Function(x) x.Id = qualifiedId)
                                info.PackageTextureInfo = texture.GetTextureInfo()
                                ' The stub is read from the DDS header only. It is compared with
                                ' the package texture, and the result also depends on whether the
                                ' package profile has a bulk data table.
                                info.ImportErrorMessage = textureInfo.GetImportErrorMessage(info.PackageTextureInfo, p.Profile.Summary.HasBulkDataTable)
                                importInfos.Add(qualifiedId, info)
                            End If
                        Catch ex As Exception
                            ddsLoadErrors.Add(qualifiedId, ex.Message)
                        End Try

                        ' The package counts as matched even when its DDS analysis threw. It still
                        ' goes into `_packages` and still enables export.
                        If Not added Then
                            _packages.Add(p)
                            added = True
                        End If

                        ' If packages P1 and P2 both contain id "X", the export entry uses P1's
                        ' texture and folder, while both P1 and P2 are listed as packages.
                        If Not _textureExports.ContainsKey(qualifiedId) Then
                            Dim textureExport As New TextureExport With {.Key = qualifiedId, .DDSFileInfo = ddsFiles(qualifiedId), .PackageFolder = p.PackageFolder, .Texture = p.GetTextures.FirstOrDefault(Function(x) x.Id = qualifiedId)}
                            _textureExports.Add(qualifiedId, textureExport)
                        End If
                    End If
                Next

                ' Progress advances once per package. Cancelling stops after the current package
                ' and keeps whatever was gathered so far.
                Busyness.SetProgress(i + 1, Nothing)
                If Busyness.IsCancelling Then
                    Exit For
                End If
            Next
            Busyness.SetIdleness()

            If ddsLoadErrors.Any Then
                ' The busy state is cleared before the error dialog so the dialog is not shown
                ' under the busy overlay.
                Busyness.SetIdleness()
                Dim errorViewModel As New ErrorReportViewModel($"{ddsLoadErrors.Count} textures could not be imported", "Texture", "Error", ddsLoadErrors)
                Await _dialogDisplayer.ShowDialogAsync(errorViewModel)
            End If

            _packageNames = (From p In _packages Select p.FileInfo.Name).ToArray
            ' If no package had a match, export and inject stay disabled.
            _canExport = _packages.Any
            _packageExportDirectory = New DirectoryInfo(Workspace.GetExportPackageFolderPath(_gameComponent))
            _texturePackExportDirectory = New DirectoryInfo(Workspace.GetExportTexturePackFolderPath(_gameComponent))

            ' `Not HasError` is False for items with errors, and False sorts before True, so
            ' failing textures come first. Within each group, items are ordered by key. For
            ' example, "b" with an error and "a" without an error are listed as b, a.
            LoadItems((From p In importInfos Select New DDSSummaryViewModel(p.Key, p.Value)).OrderBy(Function(x) Not x.HasError) _
                                             .ThenBy(Function(x) x.Key).ToArray)

            OnPropertyChanged("PackageNames")
            OnPropertyChanged("PackageCount")
        Catch ex As Exception
            MessageBox.Show(ex.Message & Environment.NewLine & ex.StackTrace, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        Finally
            Busyness.SetIdleness()
        End Try
    End Function

    Private Async Function ExportTFCCommandExecuteAsync() As Task
        Try
            Await Task.Run(AddressOf ExportAsync)
        Catch ex As Exception
            MessageBox.Show(ex.Message & Environment.NewLine & ex.StackTrace, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        Finally
            Busyness.SetIdleness()
        End Try
    End Function

    ''' <summary>
    ''' First writes the game patch stub and deletes old TFC and mapping files in the export folder.
    ''' It then builds one mapping entry per texture export and writes the mapping file from the
    ''' successful entries.
    ''' </summary>
    Private Async Function ExportAsync() As Task
        Try
            Dim exportErrors As New Dictionary(Of String, String)

            Busyness.SetBusyness("Writing game profile...")
            GamePatchFactory.CreateGamePatchStub(_texturePackExportDirectory, _gameComponent)

            Busyness.SetBusyness("Cleaning up texture pack folder...")
            ' Old mapping and TFC files are removed first, so the folder ends up holding only what
            ' this run produces.
            Dim tfcMappingfiles = (From f In _texturePackExportDirectory.GetFiles Where f.Extension = UConstants.TFCMappingExtension).ToArray
            For Each f In tfcMappingfiles
                f.Delete()
            Next
            Dim tfcfiles = (From f In _texturePackExportDirectory.GetFiles Where f.Extension = UConstants.TFCExtension).ToArray
            For Each f In tfcfiles
                f.Delete()
            Next

            '#########################
            '#   1. Texture export   #
            '#########################

            Dim entries As New List(Of FTextureEntry)

            Busyness.SetBusyness("Packing textures...", _textureExports.Count)

            Dim textureExports = _textureExports.ToArray
            ' One pair of factories is shared by every texture in this run and passed to each
            ' `GetExportTextureEntry` call.
            Dim localFactory As New LocalTFCFactory
            Dim externalFactory As New ExternalTFCFactory

            For i As Integer = 0 To textureExports.Count - 1
                Dim ddsInfo = textureExports(i)

                Try
                    Dim textureExport = ddsInfo.Value
                    Dim entry = textureExport.Texture.GetExportTextureEntry(textureExport.DDSFileInfo, _texturePackExportDirectory, textureExport.PackageFolder, MappingFile.CurrentVersion, _gameComponent.Game.EnableCustomTFCs, localFactory, externalFactory)

                    entries.Add(entry)
                Catch ex As Exception
                    ' A failing texture is recorded by its key and skipped, and the loop goes on
                    ' with the remaining textures.
                    exportErrors.Add(ddsInfo.Key, ex.Message)
                End Try

                Busyness.SetProgress(i + 1, Nothing)
                If Busyness.IsCancelling Then
                    Exit For
                End If
            Next

            ' Cancelling, or having no successful entries, skips the mapping file. The old TFC and
            ' mapping files have already been deleted by then.
            If Not Busyness.IsCancelling AndAlso entries.Any Then
                Busyness.SetBusyness("Writing mapping file...")
                Dim mappingFilePath As String = Path.Combine(_texturePackExportDirectory.FullName, $"{_gameComponent.TFCMappingFileName}{UConstants.TFCMappingExtension}")
                Dim mapFile As New MappingFile(mappingFilePath, entries, MappingFile.CurrentVersion)
                mapFile.Write()
            End If

            _canExport = False

            Busyness.SetIdleness()

            If exportErrors.Any Then
                ' The message compares failures with all queued textures. For example, 2 failures
                ' out of 10 queued textures reads "2/10".
                Dim errorViewModel As New ErrorReportViewModel($"{exportErrors.Count}/{_textureExports.Count} textures could not be exported", "Texture", "Error", exportErrors)
                Await _dialogDisplayer.ShowDialogAsync(errorViewModel)
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message & Environment.NewLine & ex.StackTrace, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        Finally
            Busyness.SetIdleness()
        End Try
    End Function

    Private Async Function InjectTexturesCommandExecuteAsync() As Task
        Try
            Await Task.Run(AddressOf InjectAsync)
        Catch ex As Exception
            MessageBox.Show(ex.Message & Environment.NewLine & ex.StackTrace, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        Finally
            Busyness.SetIdleness()
        End Try
    End Function

    ''' <summary>
    ''' Reads the DDS data for each queued texture and collects the updates for the first package's
    ''' matching textures. It then writes the updated package to a sibling "_copy" file and tells
    ''' the user where it is.
    ''' </summary>
    Private Async Function InjectAsync() As Task
        Try
            Dim injectionErrors As New Dictionary(Of String, String)

            Busyness.SetBusyness("Preparing textures...", _textureExports.Count)

            Dim textureExports = _textureExports.ToArray
            Dim package = _allPackages.First
            ' Fetches only the textures whose ids were queued during refresh.
            Dim textures = package.GetTextures(textureExports.Select(Function(x) x.Key).ToArray)
            Dim localFactory As New LocalTFCFactory
            Dim externalFactory As New ExternalTFCFactory
            Dim textureUpdates As New List(Of TextureUpdate)

            For i As Integer = 0 To textureExports.Count - 1
                Dim kvp = textureExports(i)
                Try
                    Dim textureExport = kvp.Value
                    Dim texture = textures.FirstOrDefault(Function(x) x.Id = kvp.Key)
                    ' Queued ids not found in this package are skipped without recording an error.
                    If texture IsNot Nothing Then
                        ' The DDS data is produced through the texture adapter stored during
                        ' refresh, not through the one just fetched from `package`.
                        Dim updateTextureData = textureExport.Texture.GetDDSTextureData(textureExport.DDSFileInfo)
                        textureUpdates.Add(New TextureUpdate(texture, updateTextureData, Nothing))
                    End If
                Catch ex As Exception
                    injectionErrors.Add(kvp.Key, ex.Message)
                End Try

                Busyness.SetProgress(i + 1, Nothing)
                If Busyness.IsCancelling Then
                    Exit For
                End If
            Next

            '########################
            '#   2. Package write   #
            '########################

            Busyness.SetBusyness("Updating package")
            Dim packageNewFilePath As String

            Dim fi = package.FileInfo
            Dim fileName = Path.GetFileNameWithoutExtension(fi.FullName)

            ' A package at "dir\Foo.upk" is written to "dir\Foo_copy.upk". An existing copy is
            ' deleted first so `Write` starts from a fresh file.
            packageNewFilePath = $"{fi.DirectoryName}\{fileName}_copy{fi.Extension}"

            Dim packageNewFile = New FileInfo(packageNewFilePath)
            If packageNewFile.Exists Then
                packageNewFile.Delete()
            End If

            package.Updater.UpdateTextures(textureUpdates)
            package.Updater.Write(packageNewFile, Nothing)

            _canExport = False

            Busyness.SetIdleness()

            If injectionErrors.Any Then
                Dim errorViewModel As New ErrorReportViewModel($"{injectionErrors.Count}/{_textureExports.Count} textures could not be injected", "Texture", "Error", injectionErrors)
                Await _dialogDisplayer.ShowDialogAsync(errorViewModel)
            End If

            ' Receives the full path of the written copy, even though the parameter is named as a
            ' package name.
            ShowCreateCopyNotification(packageNewFilePath)
        Catch ex As Exception
            MessageBox.Show(ex.Message & Environment.NewLine & ex.StackTrace, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        Finally
            Busyness.SetIdleness()
        End Try
    End Function

    Protected Overrides Function CreateDetail(ByVal item As DDSSummaryViewModel) As DDSViewModel
        ' Builds the detail from the summary's key and texture info each time an item is selected.
        Return New DDSViewModel(item.Key, item.TextureInfo)
    End Function

    Protected Overrides Function IsFiltered(ByVal item As DDSSummaryViewModel, ByVal searchFilter As String) As Boolean
        ' Only the key is lowercased. Matching ignores case only when the caller passes the filter
        ' already in lowercase.
        Return item.Key.ToLower.Contains(searchFilter)
    End Function

    Private ReadOnly Property Busyness As IBusynessService
        Get
            ' The service is resolved from the locator on every access rather than being cached.
            Return ServiceLocator.Instance.GetService(Of IBusynessService)()
        End Get
    End Property

#End Region

End Class
End Namespace
