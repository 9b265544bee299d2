' Extends IDialogDisplayer with the export, name and object managers, and with factories for
' dialog view models. These cover creating a name, creating or editing an object import, selecting
' a name by index and suffix, selecting an object reference with an optional class-name filter,
' and importing objects with the given names and object references.
Imports EVBENIA.Presentation.Dialogs
Imports UPK.Utils.Adapters
Imports UPK.Utils.BinaryExports

Namespace Packages
    Public Interface IPackageDialogService
        Inherits IDialogDisplayer

        ReadOnly Property ObjectExportManager As IObjectExportManager
        ReadOnly Property NameManager As INameManager
        ReadOnly Property ObjectManager As IObjectManager
        Function CreateNewNameViewModel() As Dialogs.CreateNameViewModel
        Function CreateNewObjectImportViewModel() As Dialogs.CreateObjectImportViewModel
        Function CreateEditObjectImportViewModel(ByVal value As IObjectImportAdapter) As Dialogs.CreateObjectImportViewModel
        Function CreateSelectNameViewModel(ByVal nameIndex As Integer, ByVal suffix As Integer) As Dialogs.SelectNames.MainViewModel
        Function CreateSelectObjectReferenceViewModel(ByVal reference As Integer, Optional ByVal classNameFilter As String = Nothing) As Dialogs.SelectObjectReferences.MainViewModel
        Function CreateImportObjectsDialog(ByVal sourceObjectName As String, ByVal targetPath As String, ByVal targetName As String, ByVal canRename As Boolean, ByVal parentPackageName As String, ByVal names As IEnumerable(Of NameEntryExport), ByVal objectReferences As IEnumerable(Of ObjectReferenceEntryExport)) As Dialogs.ImportObjects.MainViewModel

    End Interface
End Namespace
