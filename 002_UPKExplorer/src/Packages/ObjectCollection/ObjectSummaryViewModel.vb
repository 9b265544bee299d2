' Models one export as a node in a tree of package objects, with visibility, expansion, filtering
' and indexing passed along the IObject links between parents and children. Initialize links a
' node to its children by calling SetParent on each. BuildIndex then numbers the tree depth-first,
' and a node's index must be cleared with Reset before it can be numbered again. The heavier
' detail view model is built lazily by CreateDetail, or at once by the adapter constructor. Its
' change notifications are re-raised here, and GetPackagePatchEntry, LoadGamePatch and Save all
' need it to exist.
Imports System.ComponentModel
Imports System.Windows.Input
Imports UPK.Explorer.Packages.Objects
Imports EVBENIA.Presentation
Imports UPK.Utils
Imports UPK.Utils.Adapters
Imports UPK.Utils.Adapters.Objects
Imports UPK.Utils.Adapters.Updaters.Results
Imports UPK.Utils.BinaryExports
Imports UPK.Utils.ExternalStorages
Imports UPK.Utils.GamePatches
Imports UPK.Utils.GameProfiles
Imports UPK.Utils.Packages

Namespace Packages.ObjectCollection
	Public Class ObjectSummaryViewModel
		Inherits ViewModelBase
		Implements IObject

#Region "Fields"

		Private ReadOnly _objectExport As IObjectExportAdapter
		Private ReadOnly _package As IPackageAdapter
		Private ReadOnly _dialogService As IPackageDialogService
		Private ReadOnly _gameComponent As IGameComponent
		Private ReadOnly _externalStorageResolver As IExternalStorageResolver
		Private ReadOnly _isSinglePackage As Boolean
		''' <summary>
		''' Detail view model. It stays Nothing until CreateDetail or the adapter constructor builds
		''' it, and ClearDetail disposes it and sets it back to Nothing.
		''' </summary>
		Private _detail As Objects.MainViewModel
		Private _childen As IEnumerable(Of IObject) = New IObject() {}
		''' <summary>
		''' Indent depth, computed on the first read of Depth and cached; a later SetParent does not
		''' recompute it.
		''' </summary>
		Private _depth As Integer?
		Private _parent As IObject
		Private _isVisible As Boolean
		Private _hasChildren As Boolean
		''' <summary>
		''' Position in depth-first order, assigned by BuildIndex; -1 means not yet indexed.
		''' </summary>
		Private _index As Integer = -1
		''' <summary>
		''' Filter result. While it has a value it overrides _isVisible in IsVisible and disables
		''' the expand command; Nothing means no filter applies.
		''' </summary>
		Private _filter As Boolean?
		Private _isExpanded As Boolean
		Private _ExpandCommand As ICommand

#End Region

#Region "Initialisation"

		Public Sub New(package As IPackageAdapter,
					   objectExport As IObjectExportAdapter,
					   dialogService As IPackageDialogService,
					   gameComponent As IGameComponent,
					   externalStorageResolver As IExternalStorageResolver,
					   isSinglePackage As Boolean)
			_package = package
			_objectExport = objectExport
			_dialogService = dialogService
			_gameComponent = gameComponent
			_externalStorageResolver = externalStorageResolver
			' Only exports without a group start visible; grouped ones stay hidden until their
			' parent is expanded.
			_isVisible = objectExport.Group.IsNull
			_isSinglePackage = isSinglePackage
			_ExpandCommand = New RelayCommand(AddressOf ExpandCommandExecute, AddressOf ExpandCommandCanExecute)
		End Sub
		Public Sub New(package As IPackageAdapter,
					   objectAdapter As IObjectAdapter,
					   dialogService As IPackageDialogService,
					   gameComponent As IGameComponent,
					   externalStorageResolver As IExternalStorageResolver,
					   isSinglePackage As Boolean)
			Me.New(package, objectAdapter.ExportObject, dialogService, gameComponent, externalStorageResolver, isSinglePackage)
			' The adapter is already loaded, so the detail is built now and CreateDetail returns
			' it later without loading the object again.
			_detail = New Objects.MainViewModel(package, objectAdapter, dialogService, gameComponent, externalStorageResolver, isSinglePackage)
			AddHandler _detail.PropertyChanged, AddressOf OnDetailPropertyChanged
		End Sub

#End Region

#Region "Properties"

		Public ReadOnly Property ExpandCommand As ICommand
			Get
				Return _ExpandCommand
			End Get
		End Property
		Public ReadOnly Property Name As String
			Get
				Return _objectExport.ObjectName.ToString
			End Get
		End Property
		Public ReadOnly Property Type As String
			Get
				Return _objectExport.ClassName
			End Get
		End Property
		Public ReadOnly Property HasError As Boolean
			Get
				' HasError, IsDirty and MarkedAsDeleted all read False while no detail is loaded.
				Return If(_detail Is Nothing, False, _detail.HasError)
			End Get
		End Property
		Public ReadOnly Property IsDirty As Boolean
			Get
				Return If(_detail Is Nothing, False, _detail.IsDirty)
			End Get
		End Property
		Public ReadOnly Property MarkedAsDeleted As Boolean
			Get
				Return If(_detail Is Nothing, False, _detail.MarkedAsDeleted)
			End Get
		End Property
		Public Property IsExpanded As Boolean
			Get
				Return _isExpanded
			End Get
			Set(value As Boolean)
				If value <> _isExpanded Then
					_isExpanded = value
					OnPropertyChanged(NameOf(IsExpanded))
				End If
			End Set
		End Property
		Public ReadOnly Property Children As IEnumerable(Of IObject)
			Get
				Return _childen
			End Get
		End Property
		Public ReadOnly Property Depth As Integer Implements IObject.Depth
			Get
				' Roots sit at 0 and each level adds 16 to its parent's value, so a root's
				' grandchild reads 32.
				If Not _depth.HasValue Then
					If _parent Is Nothing Then
						_depth = 0
					Else
						_depth = 16 + _parent.Depth
					End If
				End If
				Return _depth.Value
			End Get
		End Property
		Public ReadOnly Property HasChildren As Boolean
			Get
				Return _hasChildren
			End Get
		End Property
		Public Property IsVisible As Boolean Implements IObject.IsVisible
			Get
				' An active filter decides visibility, whatever the stored flag says.
				Return If(_filter.HasValue, _filter.Value, _isVisible)
			End Get
			Set(value As Boolean)
				If value <> _isVisible Then
					_isVisible = value
					' Hiding an expanded node also collapses it, which hides its children in turn,
					' so a whole open subtree disappears.
					If Not IsVisible AndAlso IsExpanded Then ExpandCommandExecute()
					OnPropertyChanged(NameOf(IsVisible))
				End If
			End Set
		End Property
		Public ReadOnly Property Index As Integer
			Get
				Return _index
			End Get
		End Property
		Public ReadOnly Property IsFilterActive As Boolean
			Get
				Return _filter.HasValue
			End Get
		End Property
		Public ReadOnly Property ParentGroupIndex As Integer? Implements IObject.ParentGroupIndex
			Get
				' Nothing for exports without a group, otherwise the group's table index.
				Return If(_objectExport.Group.IsNull, CType(Nothing, Integer?), _objectExport.Group.Index)
			End Get
		End Property
		Public ReadOnly Property GroupPath As String
			Get
				Return _objectExport.GroupPath
			End Get
		End Property
		Public ReadOnly Property ObjectExport As IObjectExportAdapter
			Get
				Return _objectExport
			End Get
		End Property

#End Region

#Region "Methods"

		Public Function GetPackagePatchEntry() As ObjectUpdate
			' These three methods throw InvalidOperationException until a detail exists.
			If _detail Is Nothing Then Throw New InvalidOperationException("Detail must be loaded first")
			Return _detail.GetPackagePatchEntry()
		End Function
		Public Sub LoadGamePatch(update As ObjectUpdate, refRemapper As IReferenceRemapper)
			If _detail Is Nothing Then Throw New InvalidOperationException("Detail must be loaded first")
			' The node is made visible before the patch is applied to its detail.
			IsVisible = True
			_detail.LoadGamePatch(update, refRemapper)
		End Sub
		Public Function Save() As ObjectUpdateResult
			If _detail Is Nothing Then Throw New InvalidOperationException("Detail must be loaded first")
			Return _detail.Save()
		End Function
		Public Function GetFirstVisibleParent() As IObject Implements IObject.GetFirstVisibleParent
			' Walks up until it reaches a node whose stored flag is set, or the root. The filter
			' value is not consulted here.
			Return If(_isVisible OrElse _parent Is Nothing, Me, _parent.GetFirstVisibleParent())
		End Function
		Public Sub SetFilter(value As Boolean) Implements IObject.SetFilter
			_filter = value
			OnPropertyChanged(NameOf(IsFilterActive))
			' A match also marks every ancestor as matching, so a hit deep in the tree keeps its
			' path to the root shown. False affects this node only.
			If value AndAlso _parent IsNot Nothing Then _parent.SetFilter(True)
		End Sub
		Public Sub ClearFilter()
			' Clears this node only, returning its visibility to the stored flag.
			_filter = Nothing
			OnPropertyChanged(NameOf(IsFilterActive))
		End Sub
		Public Sub SetParent(parent As IObject) Implements IObject.SetParent
			_parent = parent
		End Sub
		Public Sub BuildIndex(ByRef currentIndex As Integer) Implements IObject.BuildIndex
			' Throws if the node is already indexed, so each node needs Reset before the tree is
			' re-indexed.
			If _index <> -1 Then Throw New InvalidOperationException("Item already indexed")
			' The ByRef counter is shared across the whole walk. Starting from -1, a root with two
			' leaf children gets 0, and the children get 1 and 2.
			currentIndex += 1
			_index = currentIndex
			For Each child In _childen
				child.BuildIndex(currentIndex)
			Next
		End Sub
		Public Sub Reset()
			_index = -1
		End Sub
		Public Sub Initialize(children As IEnumerable(Of IObject))
			' The sequence is enumerated here and again by Any, and later by BuildIndex and
			' expansion, so it must be re-enumerable.
			_childen = children
			For Each child In children
				child.SetParent(Me)
			Next
			_hasChildren = children.Any()
		End Sub
		Public Sub AutoExpand(mustExpandChildren As Boolean) Implements IObject.AutoExpand
			' Expands this node when asked, then forces every ancestor open so the node becomes
			' reachable. Only a closed node is toggled.
			If mustExpandChildren AndAlso Not IsExpanded Then ExpandCommandExecute()

			If _parent IsNot Nothing Then _parent.AutoExpand(True)
		End Sub
		Public Function CreateDetail() As Objects.MainViewModel
			If _detail Is Nothing Then
				Try
					' If loading fails, a detail carrying the error message is built instead, so
					' the return value is never Nothing.
					Dim objectAdapter = _package.GetObject(ObjectExport)
					_detail = New Objects.MainViewModel(_package, objectAdapter, _dialogService, _gameComponent, _externalStorageResolver, _isSinglePackage)
				Catch ex As Exception
					_detail = New Objects.MainViewModel(ObjectExport, _dialogService, ex.Message, _isSinglePackage)
				End Try
				AddHandler _detail.PropertyChanged, AddressOf OnDetailPropertyChanged
				' IsDirty and HasError read the detail, so bindings are told to re-read them once
				' it appears.
				OnPropertyChanged(NameOf(IsDirty))
				OnPropertyChanged(NameOf(HasError))
			End If
			Return _detail
		End Function
		Public Sub ClearDetail()
			If _detail IsNot Nothing Then
				' The handler is removed before disposal so the old detail can no longer raise
				' events here.
				RemoveHandler _detail.PropertyChanged, AddressOf OnDetailPropertyChanged
				_detail.Dispose()
				_detail = Nothing
			End If
		End Sub
		Protected Overrides Sub OnDispose()
			ClearDetail()
			MyBase.OnDispose()
		End Sub

		Private Function ExpandCommandCanExecute() As Boolean
			' Expansion is only possible with children and while no filter is active.
			Return _hasChildren AndAlso Not _filter.HasValue
		End Function
		Private Sub ExpandCommandExecute()
			If IsExpanded Then
				' Works on a list copy. Hiding a child that is itself expanded also collapses it
				' through its IsVisible setter.
				_childen.ToList.ForEach(Sub(x) x.IsVisible = False)
				IsExpanded = False
			Else
				_childen.ToList.ForEach(Sub(x) x.IsVisible = True)
				IsExpanded = True
			End If
		End Sub

		Private Sub OnDetailPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
			' Only these five names are forwarded; other detail changes are ignored.
			Select Case e.PropertyName
				Case NameOf(Name)
					OnPropertyChanged(NameOf(Name))
				Case NameOf(Type)
					OnPropertyChanged(NameOf(Type))
				Case NameOf(HasError)
					OnPropertyChanged(NameOf(HasError))
				Case NameOf(IsDirty)
					OnPropertyChanged(NameOf(IsDirty))
				Case NameOf(MarkedAsDeleted)
					OnPropertyChanged(NameOf(MarkedAsDeleted))
			End Select
		End Sub

#End Region

	End Class
End Namespace
