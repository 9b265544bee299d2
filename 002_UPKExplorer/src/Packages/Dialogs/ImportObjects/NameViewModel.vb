' Presents one name entry from an imported source and maps it to a name index in the target
' package. The constructor looks for the source string among the package names. Later resolution
' comes from AutoFillIfNull, which creates the name, or from the selection dialog. Each path ends
' in Resolve, and the ResolvedIndex it stores is what GetRemapping reports.
Imports UPK.Explorer.Packages.Dialogs.SelectNames
Imports EVBENIA.Presentation.Dialogs
Imports UPK.Utils
Imports UPK.Utils.Adapters
Imports UPK.Utils.BinaryExports
Imports UPK.Utils.Packages

Namespace Packages.Dialogs.ImportObjects
    Public Class NameViewModel
        Inherits ReferenceViewModelBase(Of NameEntryExport)

        ''' <summary>
        '''     Target name entry for remapping purposes
        ''' </summary>
        Private _target As FNameEntry

        ''' <summary>
        '''     Resolved index for the target
        ''' </summary>
        Public Property ResolvedIndex As Integer

        Public Sub New(package As IPackageAdapter, value As NameEntryExport, dialogDisplayer As IDialogDisplayer)
            MyBase.New(package, value, dialogDisplayer)

            ' First step: Does this name exist?

            Dim oldName As String = package.Names.Names.FirstOrDefault(Function(x) x = _source.StringValue)
            ' When no package name equals the source string, ResolvedIndex stays at -1 until some
            ' call to Resolve replaces it.
            If oldName Is Nothing Then
                ResolvedIndex = -1
            Else
                ' The index comes from the package's own name table, so it refers to the target
                ' package rather than the source.
                Resolve(_package.Names.GetIndex(oldName))
            End If
        End Sub

        Public Overrides ReadOnly Property SourceValue As String
            Get
                Return _source.StringValue
            End Get
        End Property

        Public Sub AutoFillIfNull(nameManager As INameManager)
            If Not IsResolved Then
                ' Creating the name through the manager yields a fresh index for the source
                ' string, which is then resolved like any other index.
                Dim nameIdx As Integer = nameManager.CreateName(_source.StringValue)
                Resolve(nameIdx)
            End If
        End Sub

        ''' <summary>
        ''' Stores the index first, then passes the matching name string to the base Resolve
        ''' overload, so the index and the text stay paired.
        ''' </summary>
        Public Overloads Sub Resolve(nameIndex As Integer)
            ResolvedIndex = nameIndex
            Resolve(_package.Names.NameProvider.GetName(nameIndex))
        End Sub

        Public Function GetRemapping() As NameEntryRemapping
            ' Pairs the source entry's index with the resolved one, which can still be -1 if
            ' nothing resolved it.
            Return New NameEntryRemapping(_source.Index, ResolvedIndex)
        End Function

        Protected Overrides Function SelectNameCommandCanExecute() As Boolean
            ' The select command is disabled for entries whose string equals UConstants.None.
            Return SourceValue <> UConstants.None
        End Function

        Protected Overrides Async Function SelectNameCommandExecuteAsync() As System.Threading.Tasks.Task
            ' Replicate name search
            Dim dialog As New SelectNames.MainViewModel(_package.Names.Names, ResolvedIndex, 0, False, False)

            Await _dialogDisplayer.ShowDialogAsync(dialog)

            ' Cancelling, or closing with no selection, leaves the current resolution untouched.
            If Not dialog.IsCancelled AndAlso dialog.SelectedItem IsNot Nothing Then
                Resolve(dialog.SelectedItem.Index)
            End If
        End Function
    End Class

End Namespace
