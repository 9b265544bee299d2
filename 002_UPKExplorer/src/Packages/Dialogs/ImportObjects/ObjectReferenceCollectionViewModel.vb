' Holds the object reference entries of an import as items sorted by object name, then by class
' name. Once the base constructor has built the items, each one tries to match itself to a package
' export or import. AutoFillNullCommand then resolves every remaining item to reference 0.
' GetRemappings collects the result from every item.
Imports System.Windows.Input
Imports EVBENIA.Presentation
Imports EVBENIA.Presentation.Dialogs
Imports UPK.Utils.Adapters
Imports UPK.Utils.BinaryExports

Namespace Packages.Dialogs.ImportObjects
    Public Class ObjectReferenceCollectionViewModel
        Inherits ReferenceCollectionViewModelBase(Of ObjectReferenceEntryExport, ObjectReferenceViewModel)

        Public Sub New(package As IPackageAdapter, objectReferences As IEnumerable(Of ObjectReferenceEntryExport), parentPackageName As String,
                       dialogDisplayer As IDialogDisplayer)
            MyBase.New(package, objectReferences, parentPackageName, dialogDisplayer)

            ' Auto-completion runs here, after the base constructor has built and sorted Items.
            For Each item In Items
                item.TryAutoComplete()
            Next
        End Sub

        Public ReadOnly Property AutoFillNullCommand As ICommand = New RelayCommand(AddressOf AutoFillNullCommandExecute, AddressOf AutoFillNullCommandCanExecute)

        Protected Overrides Function CreateItemViewModel(package As IPackageAdapter, value As ObjectReferenceEntryExport, parentPackageName As String,
                                                         dialogDisplayer As IDialogDisplayer) As ObjectReferenceViewModel
            Return New ObjectReferenceViewModel(package, value, parentPackageName, dialogDisplayer)
        End Function

        Protected Overrides Function SortItems(items As IEnumerable(Of ObjectReferenceViewModel)) As IEnumerable(Of ObjectReferenceViewModel)
            ' ToArray materialises the lazy sequence from the base constructor, so each view model
            ' and its handler is created once rather than on every enumeration of Items.
            Return items.OrderBy(Function(x) x.ObjectName).ThenBy(Function(x) x.ClassName).ToArray()
        End Function

        Public Function GetRemappings() As IEnumerable(Of ObjectReferenceEntryRemapping)
            ' Each GetRemapping reads ResolvedIndex.Value, so every item must be resolved before
            ' this is called.
            Return Items.Select(Function(x) x.GetRemapping()).ToArray()
        End Function

#Region "Commands"
        ''' <summary>
        ''' The command stays enabled while at least one item is unresolved.
        ''' </summary>
        Private Function AutoFillNullCommandCanExecute() As Boolean
            Return Items.Any(Function(x) Not x.IsResolved)
        End Function

        Private Sub AutoFillNullCommandExecute()
            ' Auto fill with null target
            Dim itemList = Me.Items.ToList()
            ' AutoSetNull skips items that are already resolved, so matches found earlier are
            ' kept.
            itemList.ForEach(Sub(x) x.AutoSetNull())
        End Sub
#End Region
    End Class
End Namespace
