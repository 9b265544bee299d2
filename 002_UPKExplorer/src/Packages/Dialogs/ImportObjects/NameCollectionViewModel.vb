' Lists the name entries arriving with imported objects, one NameViewModel per entry, sorted by
' source text. It provides a command that auto-fills every unresolved entry through the package's
' name manager. It also exposes one remapping per entry for the import dialog to read.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Windows.Input
Imports EVBENIA.Presentation
Imports EVBENIA.Presentation.Dialogs
Imports UPK.Utils.Adapters
Imports UPK.Utils.BinaryExports

Namespace Packages.Dialogs.ImportObjects
Public Class NameCollectionViewModel
    Inherits ReferenceCollectionViewModelBase(Of NameEntryExport, NameViewModel)

    Private ReadOnly _nameManager As INameManager

    Public Sub New(package As IPackageAdapter, names As IEnumerable(Of NameEntryExport), parentPackageName As String, dialogDisplayer As IDialogDisplayer, packageDialogService As IPackageDialogService)
        MyBase.New(package, names, parentPackageName, dialogDisplayer)
        _nameManager = packageDialogService.NameManager
        _AutoFillNullCommand = New RelayCommand(AddressOf AutoFillNullCommandExecute, AddressOf AutoFillNullCommandCanExecute)
    End Sub

    Private _AutoFillNullCommand As ICommand
    Public ReadOnly Property AutoFillNullCommand As ICommand
        Get
            Return _AutoFillNullCommand
        End Get
    End Property

    ''' <summary>
    ''' The parent package name is accepted by the base signature but not passed on to name rows.
    ''' </summary>
    Protected Overrides Function CreateItemViewModel(package As IPackageAdapter, value As NameEntryExport, parentPackageName As String, dialogDisplayer As IDialogDisplayer) As NameViewModel
        Return New NameViewModel(package, value, dialogDisplayer)
    End Function

    Protected Overrides Function SortItems(items As IEnumerable(Of NameViewModel)) As IEnumerable(Of NameViewModel)
        ' Orders rows by their source text and materializes them as an array.
        Return items.OrderBy(Function(x) x.SourceValue).ToArray()
    End Function

    Public Function GetRemappings() As IEnumerable(Of NameEntryRemapping)
        Return Items.Select(Function(x) x.GetRemapping()).ToArray()
    End Function

    ''' <summary>
    ''' Enabled while any row is still unresolved; with every row resolved, or no rows at all, it is
    ''' disabled.
    ''' </summary>
    Private Function AutoFillNullCommandCanExecute() As Boolean
        Return Items.Any(Function(x) Not x.IsResolved)
    End Function

    Private Sub AutoFillNullCommandExecute()
        ' ToList makes a snapshot so List.ForEach can run AutoFillIfNull on each row, passing the
        ' shared name manager.
        Items.ToList().ForEach(Sub(x) x.AutoFillIfNull(_nameManager))
    End Sub
End Class
End Namespace
