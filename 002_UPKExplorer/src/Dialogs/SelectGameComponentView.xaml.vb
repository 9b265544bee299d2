' Dialog for choosing a game component, built either as a list of whole games or as one game's
' main part followed by its DLCs. Each input component is wrapped in a GameComponentViewModel, the
' first entry is preselected, and the wrappers are disposed with the dialog.
Imports EVBENIA.Presentation.Dialogs

Namespace Dialogs
Public Class SelectGameComponentView
End Class

Public Class SelectGameComponentViewModel
	Inherits CancellableDialogViewModelBase

	Private ReadOnly _components As New List(Of GameComponentViewModel)
	Private ReadOnly _isGamesOnly As Boolean
	Private _selectedComponent As GameComponentViewModel

	Public Sub New(ByVal components As IEnumerable(Of UPK.Utils.GameProfiles.IGameComponent), ByVal isGamesOnly As Boolean)
		If components Is Nothing Then
			Throw New ArgumentNullException("components")
		End If

		If isGamesOnly Then
			Dim vms = components.Select(Function(x) New GameComponentViewModel(x, True)).ToArray()
            ' Each OrderBy is a stable re-sort, so the last one wins: entries end up grouped by
            ' platform text, known games before unknown ones within a platform, then by name.
            _components.AddRange(vms.OrderBy(Function(x) x.DisplayName).OrderBy(Function(x) x.IsUnknownGame).OrderBy(Function(x) x.Platform))
		Else
			' Only the first non-DLC component is kept as the main entry; DLCs follow in input
			' order, and with no main part the list is just the DLCs.
			Dim mainComponent = components.FirstOrDefault(Function(x) Not x.IsDLC)
			Dim dlcs = components.Where(Function(x) x.IsDLC).Select(Function(x) New GameComponentViewModel(x, False)).ToArray()

			If mainComponent IsNot Nothing Then
				_components.Add(New GameComponentViewModel(mainComponent, False))
			End If
			_components.AddRange(dlcs)
		End If

		_selectedComponent = _components.FirstOrDefault()
		_isGamesOnly = isGamesOnly
	End Sub

	Public ReadOnly Property IsGamesOnly() As Boolean
		Get
			Return _isGamesOnly
		End Get
	End Property

	Public ReadOnly Property Components() As IEnumerable(Of GameComponentViewModel)
		Get
			Return _components
		End Get
	End Property

	Public Property SelectedComponent() As GameComponentViewModel
		Get
			Return _selectedComponent
		End Get
		Set(ByVal value As GameComponentViewModel)
			If Not Object.ReferenceEquals(value, _selectedComponent) Then
				_selectedComponent = value
				OnPropertyChanged("SelectedComponent")
			End If
		End Set
	End Property

	Protected Overrides Function OpenCommandCanExecute() As Boolean
		Return SelectedComponent IsNot Nothing
	End Function

	Protected Overrides Sub OnDispose()
		If _components IsNot Nothing Then
            _components.ToList().ForEach(Sub(x) x.Dispose())
		End If

		MyBase.OnDispose()
	End Sub
End Class
End Namespace
