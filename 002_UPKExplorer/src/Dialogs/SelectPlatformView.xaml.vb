' Dialog listing every Platforms value except Unknown and enabling confirmation only once a
' platform other than Unknown is selected.
Imports UPK.Utils.GameProfiles
Imports EVBENIA.Presentation.Dialogs

Namespace Dialogs
Public Class SelectPlatformView
End Class

Public Class SelectPlatformViewModel
	Inherits CancellableDialogViewModelBase

	Private ReadOnly _allPlatforms As IEnumerable(Of Platforms)
	''' <summary>
	''' Nothing assigns the enum's zero value, so the initial selection depends on how Platforms
	''' numbers its members.
	''' </summary>
	Private _selectedPlatform As Platforms = Nothing

    Public Sub New()
        ' Except removes Unknown so it cannot be chosen; ToArray fixes the list once.
        _allPlatforms = [Enum].GetValues(GetType(Platforms)).OfType(Of Platforms)().Except({Platforms.Unknown}).ToArray()
    End Sub

	Public ReadOnly Property AllPlatforms() As IEnumerable(Of Platforms)
		Get
			Return _allPlatforms
		End Get
	End Property

	Public Property SelectedPlatform() As Platforms
		Get
			Return _selectedPlatform
		End Get
		Set(ByVal value As Platforms)
			If value <> _selectedPlatform Then
				_selectedPlatform = value
				OnPropertyChanged("SelectedPlatform")
			End If
		End Set
	End Property

	Protected Overrides Function OpenCommandCanExecute() As Boolean
		Return SelectedPlatform <> Platforms.Unknown
	End Function
End Class
End Namespace
