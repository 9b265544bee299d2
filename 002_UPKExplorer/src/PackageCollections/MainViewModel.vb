' Lists the packages of a game component as filterable summaries and builds game patches from the
' modified ones. The constructor starts Initialize on a background task. Initialize sorts the
' packages by relative path, wraps each in a summary subscribed to its PropertyChanged, reports
' progress and honours cancellation, then hands the list to the base class. DirtyPackageCount and
' the dirty filter count a package that is dirty or can load a patch, whereas patch creation and
' its CanExecute look only at IsDirty. Summary property changes refresh the count, and dispose
' unhooks the handlers.
Imports System.ComponentModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Input
Imports UPK.Explorer.Dialogs
Imports UPK.Explorer.Packages
Imports UPK.Explorer.Services
Imports UPK.Explorer.Utils
Imports EVBENIA.Presentation
Imports EVBENIA.Presentation.Dialogs
Imports UPK.Utils.Adapters
Imports UPK.Utils.ExternalStorages
Imports UPK.Utils.GameProfiles

Namespace PackageCollections
    Public Class MainViewModel
        Inherits FilteredCollectionViewModelBase(Of PackageSummaryViewModel, Packages.MainViewModel)

        Private ReadOnly _gameComponent As IGameComponent
        Private ReadOnly _textureRepo As Repositories.ITextureRepository
        Private ReadOnly _externalStorageResolver As IExternalStorageResolver
        Private ReadOnly _dialogDisplayer As IDialogDisplayer
        Private ReadOnly _isSinglePackage As Boolean
        ''' <summary>
        ''' The texture-pack export folder for this game component; it is passed to each summary and
        ''' to GamePatchFactory when the patch stub is created.
        ''' </summary>
        Private ReadOnly _gamePatchDirectory As DirectoryInfo
        Private _packages As IEnumerable(Of IPackageAdapter)

        Public Sub New(ByVal packages As IEnumerable(Of IPackageAdapter), ByVal gameComponent As IGameComponent,
                       ByVal externalStorageResolver As IExternalStorageResolver, ByVal dialogDisplayer As IDialogDisplayer,
                       ByVal isSinglePackage As Boolean)
            Me._packages = packages
            Me._gameComponent = gameComponent
            Me._externalStorageResolver = externalStorageResolver
            Me._isSinglePackage = isSinglePackage
            Me._dialogDisplayer = dialogDisplayer


            Me.CreateGamePatchCommand = New AsyncRelayCommand(AddressOf CreateGamePatchExecuteAsync, AddressOf CreateGamePatchCanExecute)
            Me._gamePatchDirectory = New DirectoryInfo(Workspace.GetExportTexturePackFolderPath(gameComponent))
            ' Loading runs off the calling thread and _items stays Nothing until LoadItems runs,
            ' which is why the count, CanExecute and dispose guard against Nothing.
            Task.Run(AddressOf Me.Initialize)
        End Sub

        Public Property CreateGamePatchCommand As ICommand

        Public ReadOnly Property IsSinglePackage As Boolean
            Get
                Return Me._isSinglePackage
            End Get
        End Property

        Public Property FilterDirtyPackages As Boolean
            Get
                Return Me._filterDirtyPackages
            End Get

            Set(ByVal value As Boolean)
                If value <> Me._filterDirtyPackages Then
                    Me._filterDirtyPackages = value
                    OnPropertyChanged("FilterDirtyPackages")
                    Me.UpdateFilter()
                End If
            End Set
        End Property

        Private _filterDirtyPackages As Boolean

        Public ReadOnly Property DirtyPackageCount As Integer
            Get
                If Me._items Is Nothing Then
                    Return 0
                End If

                ' Counts packages that are dirty or can load a patch, which matches the set kept
                ' by the FilterDirtyPackages filter.
                Return Me._items.Count(Function(x) x.IsDirty OrElse x.CanLoadPatch)
            End Get
        End Property

        Public Overrides Sub Initialize()
            Try
                Busyness.SetBusyness("Loading packages", Me._packages.Count)
                Dim items = New List(Of PackageSummaryViewModel)()
                Dim orderedPackages = Me._packages.OrderBy(Function(x) x.RelativePathFileName).ToArray()
                For i = 0 To orderedPackages.Count() - 1
                    Dim package = orderedPackages(i)

                    Dim item = New PackageSummaryViewModel(package, Me._gamePatchDirectory)
                    AddHandler item.PropertyChanged, AddressOf Me.OnSummaryPropertyChanged
                    items.Add(item)
                    Busyness.SetProgress(i + 1, Nothing)
                    ' On cancel, only the summaries created so far are loaded into the list.
                    If Busyness.IsCancelling Then Exit For
                Next

                Me.LoadItems(items)
                OnPropertyChanged("DirtyPackageCount")
            Catch ex As Exception
                MessageBox.Show(ex.Message & Environment.NewLine & ex.StackTrace, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Finally
                Busyness.SetIdleness()
            End Try
        End Sub

        ''' <summary>
        ''' A detail with unsaved changes stays cached in its summary, while a clean one is cleared;
        ''' First throws if no summary has the detail's path.
        ''' </summary>
        Protected Overrides Sub DisposeDetail(ByVal detail As Packages.MainViewModel)
            If detail.IsDirty = False Then
                Me._items.First(Function(x) x.RelativePathFileName = detail.Value.RelativePathFileName).ClearDetail()
            End If
        End Sub

        Protected Overrides Function CreateDetail(ByVal item As PackageSummaryViewModel) As Packages.MainViewModel
            Return item.GetDetail(Me.IsSinglePackage, Me._gameComponent, Me._externalStorageResolver, Me._dialogDisplayer)
        End Function

        Protected Overrides Function IsFiltered(ByVal item As PackageSummaryViewModel, ByVal searchFilter As String) As Boolean
            ' A case-insensitive substring match on the relative path; for example, the filter
            ' "ui" matches "Maps/UI_Menu".
            Return item.RelativePathFileName.ToLower().Contains(searchFilter.ToLower())
        End Function

        Protected Overrides Function GetSubFilteredItems(ByVal items As IEnumerable(Of PackageSummaryViewModel), ByVal isFiltering As Boolean) As IEnumerable(Of PackageSummaryViewModel)
            If items Is Nothing Then
                Return Nothing
            End If

            ' When the dirty filter is on, this keeps only the items counted by DirtyPackageCount;
            ' isFiltering does not affect the result.
            Return If(Me.FilterDirtyPackages, items.Where(Function(x) x.IsDirty OrElse x.CanLoadPatch), items)
        End Function

        Protected Overrides Sub OnDispose()
            If Me._items IsNot Nothing Then
                Me._items.ToList().ForEach(Sub(x) RemoveHandler x.PropertyChanged, AddressOf Me.OnSummaryPropertyChanged)
            End If

            Me._packages = Nothing
            MyBase.OnDispose()
        End Sub

        Private Function CreateGamePatchCanExecute() As Boolean
            If Me._items Is Nothing Then
                Return False
            End If

            ' Disabled while any busy operation runs and when no package is dirty; packages that
            ' can only load a patch do not enable it.
            Return Not Busyness.IsBusy AndAlso Me._items.Any(Function(x) x.IsDirty)
        End Function

        Private ReadOnly Property Busyness As IBusynessService
            Get
                Return ServiceLocator.Instance.GetService(Of IBusynessService)()
            End Get
        End Property

        Private Sub OnSummaryPropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
            ' Both properties feed DirtyPackageCount, so a change to either refreshes it.
            If e.PropertyName = "IsDirty" OrElse e.PropertyName = "CanLoadPatch" Then OnPropertyChanged("DirtyPackageCount")
        End Sub

        ''' <summary>
        ''' Creates the patch stub once, then exports each dirty package on a worker thread. A
        ''' failure in one package is recorded under its path and does not stop the rest, and
        ''' cancelling stops after the current package.
        ''' </summary>
        Private Async Function CreateGamePatchExecuteAsync() As Task
            Try
                Dim dirtyPackages = Me._items.Where(Function(x) x.IsDirty).ToArray()
                Busyness.SetBusyness("Creating package patches", dirtyPackages.Count)
                Dim errors As Dictionary(Of String, String) = New Dictionary(Of String, String)()
                Await Task.Run(Sub()
                                   GamePatchFactory.CreateGamePatchStub(Me._gamePatchDirectory, Me._gameComponent)

                                   For cnt = 0 To dirtyPackages.Count() - 1
                                       Try
                                           dirtyPackages(cnt).ExportGamePatch()
                                       Catch ex As Exception
                                           errors.Add(dirtyPackages(cnt).RelativePathFileName, ex.Message)
                                       End Try

                                       Busyness.SetProgress(cnt + 1, Nothing)
                                       If Busyness.IsCancelling Then Exit For
                                   Next
                               End Sub)

                ' The busy state is cleared before the report dialog opens, and Finally clears it
                ' again afterwards.
                If errors.Any() Then
                    Busyness.SetIdleness()
                    Await Me._dialogDisplayer.ShowDialogAsync(New ErrorReportViewModel($"{errors.Count}/{dirtyPackages.Count()} package patches could not be created", "Package", "Error", errors))
                End If
            Catch ex As Exception
                MessageBox.Show(ex.Message & Environment.NewLine & ex.StackTrace, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Finally
                Busyness.SetIdleness()
            End Try
        End Function
    End Class
End Namespace
