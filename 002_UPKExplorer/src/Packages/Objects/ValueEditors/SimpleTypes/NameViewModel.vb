Imports EVBENIA.Presentation
Imports UPK.Utils.Adapters
Imports UPK.Utils.Core

Namespace Packages.Objects.ValueEditors.SimpleTypes
    ''' <summary>
    ''' Edits a name reference by picking it from the package's name table. The pick is kept as a
    ''' copy of the name index until OnSave hands it to the caller's callback.
    ''' </summary>
    Public Class NameViewModel
        Inherits EditableObjectDataViewModelBase

        Private ReadOnly _saveAction As Action(Of UNameIndex)
        Private ReadOnly _dialogService As IPackageDialogService
        Private _nameIndex As UNameIndex
        Private _valueString As String

        Public Sub New(value As INameAdapter, saveAction As Action(Of UNameIndex), valueString As String, dialogService As IPackageDialogService)
            _nameIndex = value.NameIndex.Clone()
            _saveAction = saveAction
            _valueString = valueString
            _dialogService = dialogService

            _EditCommand = New AsyncRelayCommand(AddressOf EditCommandExecuteAsync)
        End Sub

        Public ReadOnly Property EditCommand As ICommand

        Public Property ValueString As String
            Get
                Return _valueString
            End Get
            Private Set(value As String)
                If value <> _valueString Then
                    _valueString = value
                    OnPropertyChanged()
                End If
            End Set
        End Property

        Public Overrides ReadOnly Property DataType As String
            Get
                Return "Name"
            End Get
        End Property

        Public Overrides ReadOnly Property RowCount As Integer
            Get
                Return 1
            End Get
        End Property

        Protected Overrides Sub OnSave()
            _saveAction.Invoke(_nameIndex)
        End Sub

        Private Async Function EditCommandExecuteAsync() As Task
            ' The picker opens at the current pick, so a second edit starts where the first ended.
            Dim dialog = _dialogService.CreateSelectNameViewModel(_nameIndex.NameIndex, _nameIndex.Suffix)
            Await _dialogService.ShowDialogAsync(dialog)
            If dialog.IsCancelled OrElse dialog.SelectedItem Is Nothing Then Return

            ' A fresh copy, so the adapter's own index changes only on save.
            Dim nameIndex = _nameIndex.Clone()
            nameIndex.NameIndex = dialog.SelectedItem.Index
            nameIndex.Suffix = dialog.Suffix
            _nameIndex = nameIndex
            ValueString = dialog.Preview
            IsDirty = True
        End Function
    End Class
End Namespace
