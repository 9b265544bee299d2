' Base for view models that each wrap one source entry of type TEntryExport, together with a
' package and a dialog displayer. EditCommand runs the subclass's asynchronous selection, and the
' subclass reports its result through Resolve.
Imports System.Windows.Input
Imports EVBENIA.Presentation
Imports EVBENIA.Presentation.Dialogs
Imports UPK.Utils.Adapters

Namespace Packages.Dialogs.ImportObjects
    Public MustInherit Class ReferenceViewModelBase(Of TEntryExport)
        Inherits ViewModelBase

        Protected ReadOnly _dialogDisplayer As IDialogDisplayer
        Protected ReadOnly _package As IPackageAdapter
        Protected ReadOnly _source As TEntryExport

        Protected MustOverride Function SelectNameCommandExecuteAsync() As Task

        Public MustOverride ReadOnly Property SourceValue As String

        Public Sub New(package As IPackageAdapter, value As TEntryExport, dialogDisplayer As IDialogDisplayer)
            _source = value
            _package = package
            _dialogDisplayer = dialogDisplayer
            ' AddressOf on the overridable members binds to the derived implementations, so the
            ' command runs the subclass's selection logic and any CanExecute override.
            _EditCommand = New AsyncRelayCommand(AddressOf SelectNameCommandExecuteAsync, AddressOf SelectNameCommandCanExecute)
        End Sub

        Private _EditCommand As ICommand
        Public ReadOnly Property EditCommand() As ICommand
            Get
                Return _EditCommand
            End Get
        End Property


        Public Property ResolvedValue As String

        Public Property IsResolved As Boolean

        ''' <summary>
        ''' The auto-properties raise no notifications themselves, so Resolve sets both and then
        ''' notifies; assigning them directly leaves bindings stale.
        ''' </summary>
        Protected Overloads Sub Resolve(resolvedValue As String)
            Me.ResolvedValue = resolvedValue
            Me.IsResolved = True
            OnPropertyChanged(NameOf(ResolvedValue))
            OnPropertyChanged(NameOf(IsResolved))
        End Sub

        Protected Overridable Function SelectNameCommandCanExecute() As Boolean
            Return True
        End Function
    End Class
End Namespace
