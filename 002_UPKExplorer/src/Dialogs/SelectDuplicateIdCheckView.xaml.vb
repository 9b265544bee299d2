' Dialog that lets the user pick one of three duplicate-ID check modes by display label, then
' turns the chosen label into a DuplicateIdCheckMode through GetValue for the caller.
Imports EVBENIA.Presentation.Dialogs

Namespace Dialogs

Public Class SelectDuplicateIdCheckView
End Class

Public Class SelectDuplicateIdCheckViewModel
	Inherits CancellableDialogViewModelBase

	''' <summary>
	''' These labels both fill the list and drive GetValue, so changing one text changes the mapping
	''' too.
	''' </summary>
	Private ReadOnly _none As String = "None"
	Private ReadOnly _standard As String = "Standard"
	Private ReadOnly _checksum As String = "Checksum analysis"
	Private ReadOnly _idChecks As List(Of String)
	Private _selectedIdCheck As String

	Public Sub New()
		_idChecks = New List(Of String)()
		_idChecks.Add(_none)
		_idChecks.Add(_standard)
		_idChecks.Add(_checksum)
		' Starts on "None", so the open command is enabled immediately.
		_selectedIdCheck = _idChecks.First()
	End Sub

	Public ReadOnly Property IdChecks() As IEnumerable(Of String)
		Get
			Return _idChecks
		End Get
	End Property

	Public Property SelectedIdCheck() As String
		Get
			Return _selectedIdCheck
		End Get
		Set(ByVal value As String)
			If value <> _selectedIdCheck Then
				_selectedIdCheck = value
				OnPropertyChanged("SelectedIdCheck")
			End If
		End Set
	End Property

	Public Function GetValue() As Explorer.Repositories.DuplicateIdCheckMode
		' Any label other than the checksum and standard texts, including an unknown string,
		' yields None.
		If _selectedIdCheck = _checksum Then
			Return Repositories.DuplicateIdCheckMode.ImageDataCheckSum
		Else
            If _selectedIdCheck = _standard Then
                Return Repositories.DuplicateIdCheckMode.MipmapProperties
            Else
                Return Repositories.DuplicateIdCheckMode.None
            End If
		End If
	End Function

	Protected Overrides Function OpenCommandCanExecute() As Boolean
		Return _selectedIdCheck IsNot Nothing
	End Function
End Class
End Namespace
