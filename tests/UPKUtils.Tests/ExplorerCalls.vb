Imports System.Windows.Input
Imports EVBENIA.Presentation
Imports UPK.Explorer
Imports UPK.Explorer.Repositories
Imports UPK.Explorer.Services
Imports UPK.Explorer.Utils
Imports UPK.Utils.Adapters
Imports UPK.Utils.ExternalStorages
Imports UPK.Utils.GameProfiles
Imports UPK.Utils.Installations
Imports UPK.Utils.Packages

' 002 keeps its profiles, workspace and busyness service in shared state, as the one program it is.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The calls of 002's MainViewModel, whose WPF base keeps it from loading here, in their order: the start
''' (New, InitializeAsync), LoadPackage and the open of one file (OpenFileCommandExecuteAsync). What they call
''' is 002's own code.
''' </summary>
Public Module ExplorerCalls

    ''' <summary>
    ''' New MainViewModel: a busyness service is registered (its ProgressViewModel asks WPF to requery the
    ''' commands), the working folder is set (SetWorkingFolderCommand), and InitializeAsync loads the data files
    ''' of the folder the program starts in.
    ''' </summary>
    Public Function Start(Optional startFolder As String = Nothing) As IReadOnlyDictionary(Of String, String)
        ServiceLocator.Instance.RegisterService(Of IBusynessService)(New Busyness())
        Workspace.Mode = Mode.Standard
        Workspace.Clear()
        UPK.Explorer.My.MySettings.Default.WorkingFolder = TestPackages.NewFolder()
        Directory.SetCurrentDirectory(If(startFolder, AppContext.BaseDirectory))
        Dim profileErrors = UPK.Explorer.Utils.GameProfiles.Initialize()
        GameManager.Initialize(UPK.Explorer.Utils.GameProfiles.PackageExtensions.Values)
        Return profileErrors
    End Function

    ''' <summary>MainViewModel.LoadPackage.</summary>
    Public Function LoadPackage(fileInfo As FileInfo, packageFolder As IPackageFolder, externalStorageResolver As IExternalStorageResolver, gameProfile As IGame) As IPackageAdapter
        Dim loadedPackage = UPKPackage.GetPackage(fileInfo, packageFolder)
        loadedPackage.ReadHeader(gameProfile.Platform, gameProfile.LZXrecompression)
        Dim packageAdapter = New PackageAdapter(loadedPackage, UPK.Explorer.Utils.GameProfiles.ObjectDescriptors, gameProfile)
        externalStorageResolver.RegisterPackage(packageAdapter)
        Return packageAdapter
    End Function

    ''' <summary>OpenFileCommandExecuteAsync up to the package editor it shows; of several candidate games the user picks the first.</summary>
    Public Function OpenFile(file As FileInfo) As PackageEditor
        Dim selectedProfile = UPK.Explorer.Utils.GameProfiles.GetGames(file, file.Directory, True, Workspace.Mode = Mode.Development).First()
        Dim resolver As New ExternalStorageResolver(file.Directory, selectedProfile)
        Dim textureProvider As New TextureRepositoryProvider(resolver, DuplicateIdCheckMode.None, True, Nothing)
        Dim packageFolder = selectedProfile.CreateDefaultPackageFolder()
        selectedProfile = packageFolder.GameComponent.Game
        Dim adapter = LoadPackage(file, packageFolder, resolver, selectedProfile)
        textureProvider.RegisterPackageTextures(adapter, packageFolder.GameComponent)
        textureProvider.LoadTextures(False)
        Return New PackageEditor(adapter, packageFolder.GameComponent, resolver, textureProvider)
    End Function

    ''' <summary>A click on a button bound to the command: refused while the command cannot run, awaited when it is async.</summary>
    Public Function Click(command As ICommand) As Task
        Assert.True(command.CanExecute(Nothing), "the button is disabled")
        If TypeOf command Is IAsyncCommand Then Return DirectCast(command, IAsyncCommand).ExecuteAsync(Nothing)
        command.Execute(Nothing)
        Return Task.CompletedTask
    End Function

    ''' <summary>A copy of the shipped data files in a new folder, for tests that add files next to them.</summary>
    Public Function CopyDataFiles() As String
        Dim root = TestPackages.NewFolder()
        For Each file In {"PackageExtensions.xml", "ObjectDescriptors.xml", Path.Combine("GameProfiles", "Dishonored.xml")}
            Directory.CreateDirectory(Path.GetDirectoryName(Path.Combine(root, file)))
            System.IO.File.Copy(Path.Combine(AppContext.BaseDirectory, file), Path.Combine(root, file))
        Next
        Return root
    End Function
End Module

''' <summary>The busy state the progress bar shows; a test sets IsCancelling as the user's Cancel button does.</summary>
Public Class Busyness
    Implements IBusynessService

    Public Property IsBusy As Boolean Implements IBusynessService.IsBusy
    Public Property IsCancelling As Boolean Implements IBusynessService.IsCancelling

    Public Sub SetBusyness(message As String) Implements IBusynessService.SetBusyness
        IsBusy = True
    End Sub

    Public Sub SetBusyness(message As String, count As Integer) Implements IBusynessService.SetBusyness
        IsBusy = True
    End Sub

    Public Sub SetProgress(value As Integer, Optional name As String = Nothing) Implements IBusynessService.SetProgress
    End Sub

    Public Sub SetIdleness() Implements IBusynessService.SetIdleness
        IsBusy = False
        IsCancelling = False
    End Sub
End Class
