' Wraps one game component for display in a selection list, exposing its name, platform text and
' unknown-game flag, plus a caller-supplied flag saying whether the list shows whole games rather
' than a game's parts.
Namespace Dialogs
Public Class GameComponentView

End Class

Public Class GameComponentViewModel
	Inherits Presentation.ViewModelBase

	Private ReadOnly _value As UPK.Utils.GameProfiles.IGameComponent
	Private ReadOnly _isGame As Boolean

	Public Sub New(ByVal value As UPK.Utils.GameProfiles.IGameComponent, ByVal isGame As Boolean)
		_value = value
		_isGame = isGame
	End Sub

	Public ReadOnly Property DisplayName() As String
		Get
			Return _value.DisplayName
		End Get
	End Property

	Public ReadOnly Property IsGame() As Boolean
		Get
			Return _isGame
		End Get
	End Property
	Public ReadOnly Property Platform() As String
		Get
			' The platform enum rendered as text; the selection dialog sorts on this string.
			Return _value.Game.Platform.ToString()
		End Get
	End Property

	Public ReadOnly Property IsUnknownGame() As Boolean
		Get
			Return _value.Game.IsUnknownGame
		End Get
	End Property

	Public ReadOnly Property Value() As UPK.Utils.GameProfiles.IGameComponent
		Get
			Return _value
		End Get
	End Property
End Class

End Namespace
