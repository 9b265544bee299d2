' Immutable row holding a name and its list position, which the picker compares against its
' starting index.
Imports EVBENIA.Presentation

Namespace Packages.Dialogs.SelectNames
    Public Class NameViewModel
        Inherits ViewModelBase

        Public Sub New(index As Integer, value As String)
            _Index = index
            _Value = value
        End Sub

        Public ReadOnly Property Index As Integer

        Public ReadOnly Property Value As String
    End Class
End Namespace
