Imports UPK.Explorer.Packages.Dialogs.SelectObjectReferences
Imports EVBENIA.Presentation.Dialogs
Imports UPK.Utils
Imports UPK.Utils.Adapters
Imports UPK.Utils.BinaryExports

Namespace Packages.Dialogs.ImportObjects
    ''' <summary>
    ''' Maps one source object reference to a signed target reference. Positive values are one-based
    ''' exports, negative values are one-based imports, and 0 is null.
    ''' </summary>
    Public Class ObjectReferenceViewModel
        Inherits ReferenceViewModelBase(Of ObjectReferenceEntryExport)

        ''' <summary>
        '''     Name of the parent package
        '''     Used during auto-match requests
        ''' </summary>
        Private ReadOnly _parentPackageName As String

        Public Sub New(package As IPackageAdapter, value As ObjectReferenceEntryExport, parentPackageName As String, dialogDisplayer As IDialogDisplayer)
            MyBase.New(package, value, dialogDisplayer)
            _parentPackageName = parentPackageName
        End Sub

        Public Overrides ReadOnly Property SourceValue As String
            Get
                Return $"{ReferenceType}: {ObjectName} ({ClassName})"
            End Get
        End Property

        Public ReadOnly Property ObjectName As String
            Get
                Return _source.ObjectName
            End Get
        End Property

        Public ReadOnly Property ClassName As String
            Get
                Return _source.ClassName
            End Get
        End Property

        Private ReadOnly Property ReferenceType As String
            Get
                ' Only positive indexes are exports. Both zero and negative indexes are labelled
                ' as imports.
                Return If(_source.Index > 0, "Exports", "Imports")
            End Get
        End Property

        ''' <summary>
        ''' Nothing until resolved. Once set, it uses the signed reference encoding.
        ''' </summary>
        Public Property ResolvedIndex As Integer?

        Public Sub AutoSetNull()
            If Not IsResolved Then
                Resolve(0)
            End If
        End Sub

        Public Function GetRemapping() As ObjectReferenceEntryRemapping
            Return ObjectReferenceEntryRemapping.FromObjectReference(_source.Index, ResolvedIndex.Value)
        End Function

        ''' <summary>
        ''' Exports win. If any export matches by name and class, imports are never tried, even when
        ''' the export match is ambiguous and nothing gets resolved.
        ''' </summary>
        Public Sub TryAutoComplete()
            ' Try to automatically match by object and type name
            Dim exactMatches = _package.ObjectExports.Where(
                Function(x) x.ObjectName.ToString() = _source.ObjectName AndAlso x.ClassName.ToString() = _source.ClassName).ToArray()

            ' If there are exact matches, try to use one for autofill
            If exactMatches.Any() Then
                ' If we have only one 
                Dim newReference As IObjectExportAdapter = Nothing
                If exactMatches.Count = 1 Then
                    newReference = exactMatches.First()
                Else
                    ' There's multiple. We're going to try to match by exact package
                    ' Try to look for the parent package
                    Dim parentPackageMatches = exactMatches.Where(Function(x) String.Compare(x.Group?.ReferenceName, _parentPackageName) = 0).ToArray()

                    ' There should only be one now. If there isn't, don't auto-match because it'll be wrong
                    If parentPackageMatches.Count = 1 Then
                        ' A tie is broken only by exactly one match in the parent package. Zero or
                        ' several such matches leave the entry for the user.
                        newReference = parentPackageMatches.First()
                    End If
                End If

                If newReference IsNot Nothing Then
                    ' Exports are one-based. For example, export Index 4 becomes reference 5,
                    ' because 0 is the null reference.
                    Resolve(newReference.Index + 1)
                End If

                Return
            End If

            ' Next try to find an exact match on import
            Dim exactImportMatches = _package.ObjectImports.Where(
                Function(x) x.Name.ToString() = _source.ObjectName AndAlso x.TypeName.ToString() = _source.ClassName).ToArray()

            ' Only auto-match if only one exact import match
            If exactImportMatches.Count = 1 Then
                ' Position of the single match in the import list.
                Dim importRefNum As Integer = _package.ObjectImports.ToList().IndexOf(exactImportMatches.First())

                ' Imports are negative and one-based. Position 0 becomes -1, and position 3
                ' becomes -4.
                Resolve(-1 * (importRefNum + 1))

                Return
            End If
        End Sub

        Public Overloads Sub Resolve(objRef As Integer)
            ResolvedIndex = objRef
            Resolve(_package.GetObjectReferenceString(objRef))
        End Sub

        Protected Overrides Async Function SelectNameCommandExecuteAsync() As System.Threading.Tasks.Task
            Dim dialog As New SelectObjectReferences.MainViewModel(_package, ResolvedIndex, ClassName)

            Await _dialogDisplayer.ShowDialogAsync(dialog)

            ' A confirmed dialog always resolves to its Value, with no check on the selection.
            If Not dialog.IsCancelled Then
                Resolve(dialog.Value)
            End If
        End Function
    End Class

End Namespace
