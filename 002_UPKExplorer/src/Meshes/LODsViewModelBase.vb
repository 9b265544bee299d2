' Holds the level-of-detail view models for one mesh and tracks which one is selected, leaving
' derived classes to decide how each LOD view model is built. ReloadAsync is the entry point: it
' disposes any previous LODs, asks the mesh adapter for its LODs, wraps each through
' CreateLODViewModel, selects and initialises the first, then raises change notifications for
' every exposed property. Choosing another LOD later initialises it on demand, and reload failures
' are surfaced through ErrorMessage instead of propagating.
Imports UPK.Explorer.Meshes.Renders
Imports EVBENIA.Presentation
Imports UPK.Utils
Imports UPK.Utils.Adapters.Objects.Meshes
Imports UPK.Utils.ExternalStorages
Imports UPK.Utils.GameProfiles

Namespace Meshes
    Public MustInherit Class LODsViewModelBase(Of TLODViewModel As LODViewModelBase(Of TSectionViewModel), TSectionViewModel As MeshSectionViewModelBase)
        Inherits ViewModelBase

        Private ReadOnly _value As IMeshAdapter
        Private ReadOnly _externalStorageResolver As IExternalStorageResolver
        Private ReadOnly _gameComponent As IGameComponent

        Public Sub New(value As IMeshAdapter, externalStorageResolver As IExternalStorageResolver, gameComponent As IGameComponent)
            ' The mesh and the resolver are required, while gameComponent is stored without a
            ' check and passed on as given.
            If value Is Nothing Then Throw New ArgumentNullException(NameOf(value))
            If externalStorageResolver Is Nothing Then Throw New ArgumentNullException(NameOf(externalStorageResolver))

            _value = value
            _externalStorageResolver = externalStorageResolver
            _gameComponent = gameComponent
        End Sub

        ''' <summary>
        ''' Starts as Nothing and is only assigned inside ReloadAsync through its backing field, so
        ''' it stays empty until a reload runs.
        ''' </summary>
        Public ReadOnly Property LODs As IEnumerable(Of TLODViewModel)

        Private _selectedLOD As TLODViewModel
        Public Property SelectedLOD As TLODViewModel
            Get
                Return _selectedLOD
            End Get
            Set(value As TLODViewModel)
                If Not Object.ReferenceEquals(value, _selectedLOD) Then
                    _selectedLOD = value

                    If _selectedLOD IsNot Nothing Then
                        ' The returned task is not awaited here, so a selection made from a
                        ' binding returns before the LOD finishes initialising.
                        _selectedLOD.InitializeAsync()
                    End If

                    OnPropertyChanged(NameOf(SelectedLOD))
                End If
            End Set
        End Property

        Public ReadOnly Property ErrorMessage As String
        Public ReadOnly Property HasError As Boolean
            Get
                Return Not String.IsNullOrEmpty(ErrorMessage)
            End Get
        End Property

        Public ReadOnly Property HasLods As Boolean
        Public ReadOnly Property IsSingleLODLoaded As Boolean

        Protected Overrides Sub OnDispose()
            If LODs IsNot Nothing Then
                LODs.ToList().ForEach(Sub(x) x.Dispose())
            End If

            MyBase.OnDispose()
        End Sub

        ''' <summary>
        ''' (For example) Loads the LODs
        ''' </summary>
        Public Async Function ReloadAsync() As Task
            ' Set before the Try so the flag already holds a value if GetLODs throws; otherwise
            ' the real count below replaces it.
            _IsSingleLODLoaded = True

            Try
                If LODs IsNot Nothing Then
                    LODs.ToList().ForEach(Sub(x) x.Dispose())
                    _LODs = Nothing
                    _selectedLOD = Nothing

                    OnPropertyChanged(NameOf(LODs))
                    OnPropertyChanged(NameOf(SelectedLOD))
                End If

                ' For example, three adapters give IsSingleLODLoaded False, HasLods True, three
                ' view models and the first one selected, while zero adapters leave SelectedLOD
                ' Nothing.
                Dim lodAdapters As IEnumerable(Of IMeshLODAdapter) = _value.GetLODs()
                _IsSingleLODLoaded = lodAdapters.Count() = 1
                _HasLods = lodAdapters.Count() > 0
                _LODs = lodAdapters.Select(Function(x) CreateLODViewModel(_value, x, _externalStorageResolver, _gameComponent)) _
                            .ToArray()
                _selectedLOD = Me.LODs.FirstOrDefault()

                If _selectedLOD IsNot Nothing Then
                    Await _selectedLOD.InitializeAsync()
                End If
            Catch ex As Exception
                ' Only the message is kept, and the notifications below still run, so the view
                ' sees whatever partial state was reached.
                _ErrorMessage = ex.Message
            End Try

            OnPropertyChanged(NameOf(LODs))
            OnPropertyChanged(NameOf(IsSingleLODLoaded))
            OnPropertyChanged(NameOf(HasLods))
            OnPropertyChanged(NameOf(SelectedLOD))
            OnPropertyChanged(NameOf(ErrorMessage))
        End Function

        Protected MustOverride Function CreateLODViewModel(mesh As IMeshAdapter,
                                                           value As IMeshLODAdapter,
                                                           externalStorageResolver As IExternalStorageResolver,
                                                           gameComponent As IGameComponent) As TLODViewModel

    End Class
End Namespace
