' Runs an object import from an exported binary file in three steps, each of which may ask the
' user through a dialog and returns Nothing if that dialog is cancelled. LoadBinaryDataExport
' loads the file into the adapter and lets the user pick which original properties to keep and
' which imported ones to drop. GetImportRemappings collects the names and object references still
' needed and asks how to remap them. FinalizeImport takes the first step's result and the
' remapper, applies both through the adapter and reports what happened.
Imports UPK.Utils.Adapters.Objects
Imports UPK.Utils.BinaryExports

Namespace Packages.Objects
Public Class ObjectImporter

    Public Async Function LoadBinaryDataExport(adapter As IObjectAdapter, file As ObjectBinaryDataExport, sourceObjectName As String, targetPath As String, targetName As String, isNew As Boolean, dialogService As IPackageDialogService) As Task(Of LoadBinaryDataExportResult)
        Dim importViewModel As Dialogs.SelectImportProperties.MainViewModel
        Dim importResult = adapter.LoadBinaryDataExport(file)
        Dim preservedPropertyNames As String() = Array.Empty(Of String)()

        ' The selection dialog is skipped when neither side has properties; then nothing is
        ' preserved, nothing is removed and the target name stays as passed in.
        If importResult.OriginalProperties.Any() OrElse importResult.ImportProperties.Any() Then
            Dim originalProperties = importResult.OriginalProperties.Select(Function(x) x.Name).ToArray()
            Dim importProperties = importResult.ImportProperties.Select(Function(x) x.Name).ToArray()

            importViewModel = New Dialogs.SelectImportProperties.MainViewModel(sourceObjectName, targetPath, targetName, isNew, originalProperties, importProperties, importResult.DefaultExclusions, importResult.MandatoryImports)

            Await dialogService.ShowDialogAsync(importViewModel)
            If importViewModel.IsCancelled Then
                Return Nothing
            End If

            targetName = importViewModel.Header.TargetName

            ' Define the properties to be preserved and remove all the others
            preservedPropertyNames = importViewModel.Properties.Where(Function(x) x.IsOriginalChecked).Select(Function(x) x.PropertyName).ToArray()
            ' Imported properties left unchecked are removed from the adapter now, while the
            ' checked originals are only applied later in FinalizeImport.
            Dim propertiesToRemove = importViewModel.Properties.Where(Function(x) Not x.IsImportChecked).Select(Function(x) x.PropertyName).ToArray()
            adapter.RemoveProperties(propertiesToRemove)
        End If

        Return New LoadBinaryDataExportResult() With {
            .LoadImportResult = importResult,
            .PreservedPropertyNames = preservedPropertyNames,
            .TargetObjectName = targetName
        }
    End Function

    Public Async Function GetImportRemappings(adapter As IObjectAdapter, file As ObjectBinaryDataExport, sourceObjectName As String, targetPath As String, targetName As String, isNew As Boolean, dialogService As IPackageDialogService) As Task(Of ReferenceRemapper)
        ' Determine which names are needed by the properties that are going to be imported
        Dim nameEntryExports = file.NameEntries
        Dim nameIndices = adapter.GetNameIndices(file.Profile)
        ' Keeps only entries whose index the adapter reports for this profile; for example, file
        ' entries with indices 3, 5 and 9 and adapter indices 5 and 9 leave entries 5 and 9.
        nameEntryExports = nameEntryExports.Where(Function(ne) nameIndices.Any(Function(ni) ni.NameIndex = ne.Index)).ToArray()
        Dim objectReferenceEntryExports = file.ObjectReferences
        Dim objectReferences = adapter.GetObjectReferences(file.Profile)
        objectReferenceEntryExports = objectReferenceEntryExports.Where(Function(oe) objectReferences.Any(Function(orf) orf.Index = oe.Index)).ToArray()

        If nameEntryExports.Any() OrElse objectReferenceEntryExports.Any() Then
            ' The group reference name is Nothing when the export object has no group.
            Dim importObjectsViewModel = dialogService.CreateImportObjectsDialog(sourceObjectName, targetPath, targetName, isNew, adapter.ExportObject.Group?.ReferenceName, nameEntryExports, objectReferenceEntryExports)

            Await dialogService.ShowDialogAsync(importObjectsViewModel)
            If importObjectsViewModel.IsCancelled Then
                Return Nothing
            End If

            ' The target name comes from the dialog header, so the user may have changed it.
            Return New ReferenceRemapper(importObjectsViewModel.GetNameRemappings(), importObjectsViewModel.GetObjectReferenceRemappings(), importObjectsViewModel.Header.TargetName)
        Else
            ' With nothing to remap, an empty remapper carries the caller's target name unchanged.
            Return New ReferenceRemapper(Array.Empty(Of NameEntryRemapping)(), Array.Empty(Of ObjectReferenceEntryRemapping)(), targetName)
        End If
    End Function

    Public Async Function FinalizeImport(adapter As IObjectAdapter, file As ObjectBinaryDataExport, loadBinaryDataExportResult As LoadBinaryDataExportResult, remappings As ReferenceRemapper, sourceObjectName As String, dialogService As IPackageDialogService) As Task(Of Boolean)
        ' Rebuilds the preserved originals by matching names against the names chosen in
        ' LoadBinaryDataExport.
        Dim finalizeProperties = loadBinaryDataExportResult.LoadImportResult.OriginalProperties.Where(Function(x) loadBinaryDataExportResult.PreservedPropertyNames.Contains(x.Name)).ToArray()
        Dim importResult = adapter.FinalizeObjectImport(finalizeProperties, loadBinaryDataExportResult.LoadImportResult.ImportedPropertiesSize, remappings, file.Profile)

        ' The report dialog appears only when the adapter returned entries.
        If importResult.Any() Then
            Dim viewModel = New UPK.Explorer.Dialogs.ErrorReportViewModel($"{sourceObjectName} import result", "Severity", "Message", importResult)
            Await dialogService.ShowDialogAsync(viewModel)
        End If

        ' Only entries keyed "Error" count as failure, so a result with warnings alone, or an
        ' empty one, returns True.
        Return Not importResult.Any(Function(x) x.Key = "Error")
    End Function
End Class
End Namespace
