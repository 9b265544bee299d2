Imports EVBENIA.Presentation
Imports UPK.Utils.Adapters

Namespace Packages.Objects.ValueEditors.SimpleTypes
    ''' <summary>
    ''' Edits an object reference by picking an export or import, optionally limited to one class.
    ''' Without onChanged the pick is saved into the reference by OnSave. With onChanged the pick is
    ''' handed over at once as (old reference, new reference) and the owner applies it.
    ''' </summary>
    Public Class ObjectReferenceViewModel
        Inherits EditableObjectDataViewModelBase

        Private ReadOnly _value As IObjectReferenceAdapter
        Private ReadOnly _classNameFilter As String
        Private ReadOnly _package As IPackageAdapter
        Private ReadOnly _dialogService As IPackageDialogService
        Private ReadOnly _onChanged As Action(Of Integer, Integer)
        ''' <summary>
        ''' Working pick as a reference index; the adapter in _value only receives it when OnSave
        ''' calls Update.
        ''' </summary>
        Private _reference As Integer
        Private _valueString As String

        Public Sub New(value As IObjectReferenceAdapter, classNameFilter As String, package As IPackageAdapter, dialogService As IPackageDialogService, onChanged As Action(Of Integer, Integer))
            _value = value
            _classNameFilter = classNameFilter
            _package = package
            _dialogService = dialogService
            _onChanged = onChanged

            ' The index is copied out here, so picks made in the dialog leave the adapter
            ' unchanged until save.
            _reference = value.Value.Index
            ' The display text always comes from the package for the current index, and is
            ' computed again after every accepted pick.
            _valueString = package.GetObjectReferenceString(_reference)

            _EditCommand = New AsyncRelayCommand(AddressOf EditCommandExecuteAsync)
        End Sub

        Public ReadOnly Property EditCommand As ICommand

        Public Property ValueString As String
            Get
                Return _valueString
            End Get
            Private Set(value As String)
                ' PropertyChanged is raised only on a real change of the text, so setting the same
                ' string again does not notify bindings.
                If value <> _valueString Then
                    _valueString = value
                    OnPropertyChanged()
                End If
            End Set
        End Property

        Public Overrides ReadOnly Property DataType As String
            Get
                Return "Object reference"
            End Get
        End Property

        Public Overrides ReadOnly Property RowCount As Integer
            Get
                Return 1
            End Get
        End Property

        ''' <summary>
        ''' Writes the working index into the adapter; the edit command sets IsDirty only when no
        ''' onChanged callback was given.
        ''' </summary>
        Protected Overrides Sub OnSave()
            _value.Update(_reference)
        End Sub

        Private Async Function EditCommandExecuteAsync() As Task
            ' The dialog opens at the current pick and is limited to the class name filter passed
            ' to the constructor.
            Dim dialog = _dialogService.CreateSelectObjectReferenceViewModel(_reference, _classNameFilter)
            Await _dialogService.ShowDialogAsync(dialog)
            ' A cancelled dialog, or the same index picked again (for example 7 when _reference is
            ' already 7), returns here, so neither the dirty flag nor the callback fires.
            If dialog.IsCancelled OrElse dialog.Value = _reference Then Return

            ' The previous index is kept so the callback receives both the old and the new
            ' reference.
            Dim oldReference = _reference
            _reference = dialog.Value
            ValueString = _package.GetObjectReferenceString(_reference)

            ' Exactly one path runs: either the row is marked dirty for a later OnSave, or the
            ' owner is told at once through the callback.
            If _onChanged Is Nothing Then
                IsDirty = True
            Else
                _onChanged.Invoke(oldReference, _reference)
            End If
        End Function
    End Class
End Namespace
