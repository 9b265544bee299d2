' Applies a table patch (names, imports or exports) to a loaded package through its adapter. Each
' public method gives ApplyTablePatch four table-specific callbacks: read the current entries, get
' the entry or adapter at an existing index, add a new entry, and copy values onto an existing
' one. The shared routine remaps every name and object reference in each patch entry through the
' IReferenceRemapper, then adds or updates it in ascending index order. It returns the change in
' the table's calculated size and the number of patch entries.
Imports System
Imports System.Collections.Generic
Imports System.Linq
Imports UPK.Utils.Core
Imports UPK.Utils.GamePatches
Imports UPK.Utils.Packages
Imports UPK.Utils.PackageProfiles
Imports UPK.Utils.BinaryExports

Namespace Adapters.Updaters
    Public Class TableUpdater
        Private ReadOnly _value As UPKPackage
        Private ReadOnly _adapter As IPackageAdapter

        Public Sub New(value As UPKPackage, adapter As IPackageAdapter)
            _value = value
            _adapter = adapter
        End Sub

        ''' <summary>
        ''' Names are read and updated directly on the package's entries by replacing their string,
        ''' while imports and exports are added and fetched through the adapter.
        ''' </summary>
        Public Function ApplyNameTablePatch(patch As TableUpdate(Of FNameEntry), profile As IPackageProfile, remapper As IReferenceRemapper) As TableUpdater.TableUpdateResult
            Return ApplyTablePatch(patch, profile, remapper, _
                        Function() _value.Names, _
                        Function(index) _value.Names(index), _
                        Sub(x) _adapter.Names.AddNameEntry(x), _
                        Sub(x, y) x.Update(y.Value))
        End Function

        Public Function ApplyObjectImportsPatch(patch As TableUpdate(Of FObjectImport), profile As IPackageProfile, remapper As IReferenceRemapper) As TableUpdater.TableUpdateResult
            Return ApplyTablePatch(patch, profile, remapper, _
            Function() _value.ObjectImports, _
            Function(index) _adapter.ObjectImports(index), _
            Sub(x)
                Dim newEntry = _adapter.CreateObjectImportEntry(x)
                _adapter.AddObjectImportEntry(newEntry)
            End Sub, _
            Sub(x, y) x.Update(y.PackageName, y.TypeName, y.Name, y.Owner))
        End Function

        ''' <summary>
        ''' For an existing export, only the object name is copied from the patch entry.
        ''' </summary>
        Public Function ApplyObjectExportsPatch(patch As TableUpdate(Of FObjectExport), profile As IPackageProfile, remapper As IReferenceRemapper) As TableUpdater.TableUpdateResult
            Return ApplyTablePatch(patch, profile, remapper, _
                            Function() _value.ObjectExports, _
                            Function(index) _adapter.ObjectExports(index), _
                            Sub(x)
                                Dim newEntry = _adapter.CreateObjectExportEntry(x)
                                _adapter.AddObjectExportEntry(newEntry)
                            End Sub, _
                            Sub(x, y) x.ObjectName.Update(y.ObjectName))
        End Function

        Private Function ApplyTablePatch(Of TEntry As {IFileData, New}, TAdapter)(patch As TableUpdate(Of TEntry), profile As IPackageProfile, remapper As IReferenceRemapper, _
                                                    originalItems As Func(Of IEnumerable(Of TEntry)), _
                                                    getAdapter As Func(Of Integer, TAdapter), _
                                                    addEntry As Action(Of TEntry), _
                                                    updateEntry As Action(Of TAdapter, TEntry)) As TableUpdater.TableUpdateResult

            ' originalItems is called again after the loop, so it must return the live table; the
            ' final sum minus this one gives the size change.
            Dim originalSize = originalItems().Sum(Function(x) x.GetCalculatedLocalDataSize(profile))
            ' Captured before any additions, so entries added during this run cannot be targeted
            ' as updates.
            Dim lastOriginalItemIndex = originalItems().Count - 1
            Dim countDiff = originalItems().Count - patch.OriginalTableCount

            ' Ascending index order makes new entries append in the same order as their patch
            ' indices.
            Dim sortedEntries = (From i In patch.Entries Order By i.Index Ascending).ToArray()

            For Each itemToLoad In sortedEntries
                'remap name references
                For Each nameIndex In itemToLoad.Value.GetNameIndices(profile)
                    Dim oldValue As Integer = nameIndex.NameIndex
                    Dim newValue As Integer = remapper.GetRemappedNameIndex(oldValue)
                    If newValue <> oldValue Then
                        nameIndex.NameIndex = newValue
                    End If
                Next

                'remap object references
                For Each objectReference In itemToLoad.Value.GetObjectReferences(profile)
                    Dim oldValue As Integer = objectReference.Index
                    Dim newValue As Integer = remapper.GetRemappedObjectReference(oldValue)
                    If newValue <> oldValue Then
                        objectReference.Update(newValue)
                    End If
                Next

                If itemToLoad.IsNew Then
                    If addEntry Is Nothing Then
                        Throw New InvalidOperationException($"Adding new {GetType(TEntry).Name} is now supported")
                    End If

                    addEntry.Invoke(itemToLoad.Value)
                Else
                    ' Example: with 50 entries before the patch, the highest index that can be
                    ' updated is 49.
                    If itemToLoad.Index > lastOriginalItemIndex Then
                        Throw New InvalidOperationException($"Cannot update {GetType(TEntry).Name}. Index {itemToLoad.Index} not found (max index is {lastOriginalItemIndex})")
                    End If

                    If updateEntry Is Nothing Then
                        Throw New InvalidOperationException($"Updating existing {GetType(TEntry).Name} is now supported")
                    End If

                    Dim entryAdapter As TAdapter = getAdapter.Invoke(itemToLoad.Index)
                    updateEntry.Invoke(entryAdapter, itemToLoad.Value)
                End If
            Next

            ' A positive value means the table grew; the Long sum is narrowed to Integer by
            ' TableUpdateResult.
            Dim sizeDiff = originalItems().Sum(Function(x) x.GetCalculatedLocalDataSize(profile)) - originalSize
            ' The count includes every patch entry, both new and updated.
            Return New TableUpdateResult(sizeDiff, patch.Entries.Count())
        End Function

        ''' <summary>
        ''' Carries a table's byte-size change and the number of patch entries processed.
        ''' </summary>
        Public Class TableUpdateResult
            Private _SizeDiff As Integer
            Private _UpdateCount As Integer

            Public Sub New(sizeDiff As Long, updateCount As Integer)
                _SizeDiff = CInt(sizeDiff)
                _UpdateCount = updateCount
            End Sub

            Public ReadOnly Property SizeDiff As Integer
                Get
                    Return _SizeDiff
                End Get
            End Property

            Public ReadOnly Property UpdateCount As Integer
                Get
                    Return _UpdateCount
                End Get
            End Property
        End Class
    End Class

End Namespace
