' A name table entry: its position index and string value.
Namespace Packages
Public Interface INameEntry
	ReadOnly Property Index As Integer
	ReadOnly Property Value As String
End Interface
End Namespace
