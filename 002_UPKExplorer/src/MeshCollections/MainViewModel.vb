Imports UPK.Explorer.Services
Imports EVBENIA.Presentation
Imports UPK.Utils.Adapters
Imports UPK.Utils.Adapters.Objects.Meshes
Imports UPK.Utils.ExternalStorages
Imports UPK.Utils.GameProfiles

Namespace MeshCollections
    ''' <summary>
    ''' Lists the static and skeletal meshes of the packages, one row per mesh id, and shows the
    ''' selected one in a Meshes.MainViewModel.
    ''' </summary>
    Public Class MainViewModel
        Inherits FilteredCollectionViewModelBase(Of MeshSummaryViewModel, Meshes.MainViewModel)

        Private ReadOnly _gameComponent As IGameComponent
        Private ReadOnly _isSinglePackage As Boolean
        Private ReadOnly _externalStorageResolver As IExternalStorageResolver
        Private _packages As IEnumerable(Of IPackageAdapter)

        Public Sub New(packages As IEnumerable(Of IPackageAdapter), gameComponent As IGameComponent, isSinglePackage As Boolean, externalStorageResolver As IExternalStorageResolver)
            If packages Is Nothing Then Throw New ArgumentNullException(NameOf(packages))

            _packages = packages
            _gameComponent = gameComponent
            _isSinglePackage = isSinglePackage
            _externalStorageResolver = externalStorageResolver
        End Sub

        Public Overrides Sub Initialize()
            ' Not awaited. The meshes are read on a worker thread and listed once all are read.
            InitializeAsync()
        End Sub

        Protected Overrides Function CreateDetail(item As MeshSummaryViewModel) As Meshes.MainViewModel
            ' The packages tab is only worth showing when several packages were opened.
            Return New Meshes.MainViewModel(item.Name, item.UniqueId, item.Value, item.Packages, Not _isSinglePackage, _externalStorageResolver, _gameComponent)
        End Function

        Protected Overrides Function IsFiltered(item As MeshSummaryViewModel, searchFilter As String) As Boolean
            ' Case-insensitive substring match on the id.
            Return item.Id.ToLower().Contains(searchFilter)
        End Function

        Protected Overrides Sub OnDispose()
            _packages = Nothing
            MyBase.OnDispose()
        End Sub

        Private ReadOnly Property Busyness As IBusynessService
            Get
                Return ServiceLocator.Instance.GetService(Of IBusynessService)()
            End Get
        End Property

        Private Async Function InitializeAsync() As Task
            Dim items = Await Task.Run(AddressOf LoadMeshes)
            LoadItems(items)
        End Function

        ''' <summary>
        ''' Reads the meshes of every package whose profile supports them, then groups them by id.
        ''' On cancel the packages read so far are kept.
        ''' </summary>
        Private Function LoadMeshes() As IEnumerable(Of MeshSummaryViewModel)
            Dim meshes As New List(Of KeyValuePair(Of IPackageAdapter, IMeshAdapter))
            Try
                Dim orderedPackages = _packages.OrderBy(Function(x) x.RelativePathFileName).ToArray()
                Busyness.SetBusyness("Loading meshes", orderedPackages.Count)
                For i = 0 To orderedPackages.Count() - 1
                    Dim package = orderedPackages(i)
                    ' A package whose meshes can't be read is left out, like a texture that fails
                    ' in the texture list.
                    Try
                        If package.Profile.Mesh.StaticMesh.IsSupported Then
                            meshes.AddRange(package.GetStaticMeshes().Select(Function(x) New KeyValuePair(Of IPackageAdapter, IMeshAdapter)(package, x)))
                        End If
                        If package.Profile.Mesh.SkeletalMesh.IsSupported Then
                            meshes.AddRange(package.GetSkeletalMeshes().Select(Function(x) New KeyValuePair(Of IPackageAdapter, IMeshAdapter)(package, x)))
                        End If
                    Catch ex As Exception
                    End Try

                    Busyness.SetProgress(i + 1, Nothing)
                    If Busyness.IsCancelling Then Exit For
                Next
            Finally
                Busyness.SetIdleness()
            End Try

            Return meshes.GroupBy(Function(x) x.Value.Id).OrderBy(Function(x) x.Key).
                Select(Function(x) New MeshSummaryViewModel(x.First().Value, x.Select(Function(y) y.Key).ToArray())).ToArray()
        End Function
    End Class
End Namespace
