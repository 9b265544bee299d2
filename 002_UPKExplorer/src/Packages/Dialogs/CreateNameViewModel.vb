' Holds the input of a cancellable dialog: a text value and whether it is Unicode. Both setters
' ignore unchanged values and raise PropertyChanged only on a real change. The open command is
' enabled only while Value is neither Nothing nor empty.
Imports EVBENIA.Presentation.Dialogs

Namespace Packages.Dialogs
Public Class CreateNameViewModel : Inherits CancellableDialogViewModelBase
    Private _value As String
    Private _isUnicode As Boolean

#Region "Getter and Setter"
    Public Property Value As String
        Set(value As String)
            If value = _value Then Exit Property
            _value = value
            OnPropertyChanged("Value")
        End Set
        Get
            Return _value
        End Get
    End Property

    Public Property IsUnicode As Boolean
        Set(value As Boolean)
            If value = _isUnicode Then Exit Property
            _isUnicode = value
            OnPropertyChanged("IsUnicode")
        End Set
        Get
            Return _isUnicode
        End Get
    End Property

#End Region

    Protected Overrides Function OpenCommandCanExecute() As Boolean
        Return Not String.IsNullOrEmpty(Value)
    End Function
End Class
End Namespace
