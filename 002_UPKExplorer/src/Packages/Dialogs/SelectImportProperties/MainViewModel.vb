' Builds the property-selection state for an import: a header for the target name, and one
' PropertyImportViewModel per property name found in either list. Each row's flags come from its
' membership in the four name lists. OpenCommandCanExecute holds only while the header's target
' name is non-empty.
Imports EVBENIA.Presentation.Dialogs

Namespace Packages.Dialogs.SelectImportProperties
    Public Class MainViewModel
        Inherits CancellableDialogViewModelBase
        Private ReadOnly _header As ObjectImportHeaderViewModel


        Public Sub New(sourceObjectName As String, targetPath As String, targetName As String, canRename As Boolean, originalPropertyNames As IEnumerable(Of String), importPropertyNames As IEnumerable(Of String), defaultExclusions As IEnumerable(Of String), mandatorImports As IEnumerable(Of String))
            _header = New ObjectImportHeaderViewModel(sourceObjectName, targetPath, targetName, canRename)
            ' Union of both lists with duplicates removed, sorted by the default string comparer,
            ' so each name appears once; for example, {"B","A"} and {"A","C"} give A, B, C.
            Dim propertyNames = originalPropertyNames.Concat(importPropertyNames).Distinct.OrderBy(Function(x) x).ToArray
            Dim propertyViewModels = New List(Of PropertyImportViewModel)
            For Each originalProperty In propertyNames
                Dim isOriginal = originalPropertyNames.Contains(originalProperty)
                Dim isImport = importPropertyNames.Contains(originalProperty)
                Dim isDefaultExcluded = defaultExclusions.Contains(originalProperty)
                Dim isMandatoryImport = mandatorImports.Contains(originalProperty)
                ' Rows get the header's TargetObjectName as it is now, so renaming the target
                ' later does not update them.
                propertyViewModels.Add(New PropertyImportViewModel(sourceObjectName, _header.TargetObjectName, originalProperty, isOriginal, isImport, isDefaultExcluded, isMandatoryImport))
            Next
            Me.Properties = propertyViewModels
        End Sub

        Public ReadOnly Property Header As ObjectImportHeaderViewModel
            Get
                Return _header
            End Get
        End Property

        Public Overloads ReadOnly Property Properties As IEnumerable(Of PropertyImportViewModel)

        Protected Overrides Function OpenCommandCanExecute() As Boolean
            Return _header.IsValid
        End Function

        Protected Overrides Sub OnDispose()
            _header?.Dispose()
            Properties?.ToList.ForEach(Sub(x) x.Dispose())
            MyBase.OnDispose()
        End Sub
    End Class
End Namespace
