' Base for one row of a package table: it holds the row's position, whether the row was added in
' this session, and a dirty flag that enables its undo command. Undo on a new row raises Deleted
' so the owning table removes it; on an existing row it calls RestoreValue.
Imports System.Windows.Input
Imports EVBENIA.Presentation

Namespace Packages
Public MustInherit Class TableItemViewModelBase
    Inherits ViewModelBase

    Private ReadOnly _isNew As Boolean
    Private _lenght As Integer


#Region "Events"

    Public Event Deleted As EventHandler(Of EventArgs)

#End Region

    Public MustOverride ReadOnly Property EntrySize As Integer
    Public MustOverride Sub Save()

    Sub New(index As Integer, isNew As Boolean)
        _Index = index
        _isNew = isNew

        _UndoCommand = New RelayCommand(AddressOf UndoCommandExecute, AddressOf UndoCommandCanExecute)
    End Sub

#Region "Databinding Members"

    ' State
    Private _isDirty As Boolean

    Public ReadOnly Property IsNew As Boolean
        Get
            Return _isNew
        End Get
    End Property

    Public Property IsDirty As Boolean
        Get
            Return _isDirty
        End Get
        Set(value As Boolean)
            If value <> _isDirty Then
                _isDirty = value

                OnPropertyChanged()
            End If
        End Set
    End Property

    Public ReadOnly Property Index As Integer

    ''' <summary>
    ''' Called by the owning table after an earlier row is removed, so Index keeps matching the
    ''' row's position in the list.
    ''' </summary>
    Public Sub DecreaseIndex()
        _Index -= 1
        OnPropertyChanged(NameOf(Index))
    End Sub

    Public ReadOnly Property UndoCommand As ICommand

    Private Function UndoCommandCanExecute() As Boolean
        Return IsDirty
    End Function

    Private Sub UndoCommandExecute()
        If IsNew Then
            RaiseEvent Deleted(Me, EventArgs.Empty)
        Else
            RestoreValue()
        End If

        ' For a new row, the table has already unhooked this row while handling Deleted, so only
        ' the row itself sees this reset.
        IsDirty = False
    End Sub

    Protected MustOverride Sub RestoreValue()

#End Region

End Class
End Namespace
