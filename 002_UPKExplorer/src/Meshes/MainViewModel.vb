' Builds the view model behind a mesh's page. The constructor reads the mesh's body setup
' reference once, turning any exception into an error message, and registers tabs whose view
' models are built by factory functions given to LazyTabItemViewModel. Preview, Materials and UV
' Maps are always added, Bones only for skeletal mesh classes, and Packages only when showPackages
' is set. The selected tab's position is kept in a shared field, so each new instance reopens the
' tab index last chosen in any instance. Disposing disposes every tab and drops the list.
Imports System.Collections.Generic

Imports EVBENIA.Presentation
Imports EVBENIA.Presentation.Dialogs
Imports UPK.Utils
Imports UPK.Utils.Adapters
Imports UPK.Utils.Adapters.Objects.Meshes
Imports UPK.Utils.ExternalStorages
Imports UPK.Utils.GameProfiles

Namespace Meshes

  Public Class MainViewModel
    Inherits ViewModelBase

#Region "Fields"
    Private ReadOnly _value As IMeshAdapter
    Private ReadOnly _name As String

    Private _tabItems As List(Of LazyTabItemViewModel) = New List(Of LazyTabItemViewModel)
    Private _selectedTabItem As LazyTabItemViewModel

    ''' <summary>
    ''' Shared by all instances. Example: choosing Bones (index 3) and then opening a mesh with only
    ''' three tabs falls back to Preview, and the setter then stores 0.
    ''' </summary>
    Private Shared _selectedTabIndex As Integer = 0
    Private _UniqueId As Guid
    Private _HasBodySetup As Boolean
    Private _BodySetup As String
    Private _ErrorMessage As String
#End Region

#Region "Constructors"
    Public Sub New(name As String, uniqueId As Guid, value As IMeshAdapter, packages As IEnumerable(Of IPackageAdapter), showPackages As Boolean, externalStorageResolver As IExternalStorageResolver, gameComponent As IGameComponent)
      If (value Is Nothing) Then
        Throw New ArgumentNullException(NameOf(value))
      End If

      _name = name
      _value = value
      _UniqueId = uniqueId

      Try
        ' A null reference gives Nothing through ?., so HasBodySetup becomes False; an exception
        ' leaves both fields at their defaults and sets HasError.
        _BodySetup = value.GetBodySetupReference()?.ToString()
        _HasBodySetup = Not String.IsNullOrEmpty(Me.BodySetup)
      Catch ex As Exception
        _ErrorMessage = ex.Message
      End Try

      _tabItems.Add(New LazyTabItemViewModel("Preview", Function() New LODsViewModel(value, externalStorageResolver, gameComponent)))
      _tabItems.Add(New LazyTabItemViewModel("Materials", Function() New MaterialsViewModel(value)))
      _tabItems.Add(New LazyTabItemViewModel("UV Maps", Function() New UVs.MainViewModel(value)))
      ' The class name of the export object decides the Bones tab.
      If (UConstants.SkeletalMeshClasses.Contains(value.ExportObject.ClassName)) Then
        _tabItems.Add(New LazyTabItemViewModel("Bones", Function() New BonesViewModel(value)))
      End If
      If showPackages Then
        ' Count() enumerates packages here for the label, e.g. "Packages (2)"; packages is only
        ' used when showPackages is set.
        _tabItems.Add(New LazyTabItemViewModel($"Packages ({packages.Count()})", Function() New PackagesViewModel(packages)))
      End If

      ' The last selected tab index is restored when this list has it, else Preview (added first) is
      ' selected; the list always holds at least three tabs.
      Me.SelectedTabItem = If(_selectedTabIndex >= 0 AndAlso _selectedTabIndex < _tabItems.Count, _tabItems(_selectedTabIndex), _tabItems.FirstOrDefault())
    End Sub
#End Region

#Region "Properties"
    Public ReadOnly Property UniqueId As Guid
      Get
        Return _UniqueId
      End Get
    End Property

    Public ReadOnly Property Id As String
      Get
        Return _value.Id
      End Get
    End Property

    Public ReadOnly Property Name As String
      Get
        Return _name
      End Get
    End Property

    Public ReadOnly Property ClassName As String
      Get
        Return _value.ExportObject.ClassName
      End Get
    End Property

    Public ReadOnly Property HasBodySetup As Boolean
      Get
        Return _HasBodySetup
      End Get
    End Property

    Public ReadOnly Property BodySetup As String
      Get
        Return _BodySetup
      End Get
    End Property

    Public ReadOnly Property ErrorMessage As String
      Get
        Return _ErrorMessage
      End Get
    End Property

    Public ReadOnly Property HasError As Boolean
      Get
        Return Not String.IsNullOrEmpty(Me.ErrorMessage)
      End Get
    End Property

    Public ReadOnly Property TabItems As IEnumerable(Of LazyTabItemViewModel)
      Get
        Return _tabItems
      End Get
    End Property

    Public Property SelectedTabItem As LazyTabItemViewModel
      Get
        Return _selectedTabItem
      End Get
      Set(ByVal value As LazyTabItemViewModel)
        ' Setting the same instance again raises no PropertyChanged.
        If (Not ReferenceEquals(value, _selectedTabItem)) Then
          _selectedTabItem = value
          If (value Is Nothing) Then
            _selectedTabIndex = 0
          Else
            ' IndexOf gives -1 for an item not in the list; the constructor's range check later
            ' treats -1 as out of range.
            _selectedTabIndex = _tabItems.IndexOf(_selectedTabItem)
          End If
          OnPropertyChanged(NameOf(Me.SelectedTabItem))
        End If
      End Set
    End Property
#End Region

#Region "Public Methods"
#End Region

#Region "Private Methods"
#End Region

#Region "Overrides"
    ''' <summary>
    ''' Disposes each tab, then sets the list to Nothing, so a second call skips the loop and
    ''' TabItems returns Nothing afterwards.
    ''' </summary>
    Protected Overrides Sub OnDispose()
      If (_tabItems IsNot Nothing) Then
        _tabItems.ForEach(Sub(x) x.Dispose())
        _tabItems = Nothing
      End If

      MyBase.OnDispose()
    End Sub
#End Region

  End Class

End Namespace
