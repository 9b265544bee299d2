' Models one selectable UV channel index whose checked state is derived from a shared value read
' and written through the supplied delegates, so several instances behave as a radio group.
Imports EVBENIA.Presentation

Namespace Meshes
    Public Class LODUVIndexViewModel
        Inherits ViewModelBase

        Private ReadOnly _index As Integer
        Private ReadOnly _getValue As Func(Of Integer)
        Private ReadOnly _setValue As Action(Of Integer)

        Public Sub New(index As Integer, getValue As Func(Of Integer), setValue As Action(Of Integer))
            _index = index
            _getValue = getValue
            _setValue = setValue
        End Sub

        ReadOnly Property Index As Integer
            Get
                Return _index
            End Get
        End Property

        Public Property IsChecked As Boolean
            Get
                Return _getValue.Invoke() = _index
            End Get
            Set(value As Boolean)
                If value <> IsChecked Then
                    _setValue.Invoke(_index)
                End If
            End Set
        End Property

        ''' <summary>
        ''' Setting IsChecked raises no notification itself, so after the shared value changes,
        ''' callers must call Refresh on each instance to make it re-read IsChecked.
        ''' </summary>
        Public Sub Refresh()
            OnPropertyChanged(NameOf(IsChecked))
        End Sub
    End Class
End Namespace
