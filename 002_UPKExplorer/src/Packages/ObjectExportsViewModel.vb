' Shows a package's object exports as ObjectExportViewModel rows on top of the shared table base.
' Through IObjectExportManager it offers add, rename, delete, restore and remove, finding rows by
' adapter instance. Rows are filtered by group path through the base search filter, and then by
' class name. Dirty rows are turned into a patch table update, and patch updates are applied back
' as new entries or renames.
Imports UPK.Utils.Adapters
Imports UPK.Utils.Core
Imports UPK.Utils.GamePatches
Imports UPK.Utils.Packages
Imports UPK.Utils.PackageProfiles

Namespace Packages
	Public Class ObjectExportsViewModel
		Inherits TableViewModelBase(Of ObjectExportViewModel, IObjectExportAdapter)
		Implements IObjectExportManager

#Region "Fields"

		Private _classSearchFilter As String

#End Region

#Region "Initialisation"

		Public Sub New(package As IPackageAdapter)
			MyBase.New(package)
		End Sub

#End Region

#Region "Properties"

		Public Property ClassSearchFilter As String
			Get
				Return _classSearchFilter
			End Get
			Set(value As String)
				If value <> _classSearchFilter Then
					_classSearchFilter = value
					OnPropertyChanged(NameOf(ClassSearchFilter))
					' Any change to the class filter reapplies the whole filter.
					UpdateFilter()
				End If
			End Set
		End Property

#End Region

#Region "Methods"

		Public Function GetPackagePatchEntry() As TableUpdate(Of FObjectExport)
			' The count sent with the entries is the number of rows not flagged new; only dirty
			' rows produce entries.
			Dim newItemCount = _items.Count(Function(_x) Not _x.IsNew)
			Dim entries = (From entry In _items
						   Where entry.IsDirty
						   Select entry.GetEntryUpdate()).ToArray()

			Return New TableUpdate(Of FObjectExport)(newItemCount, entries)
		End Function
		Public Sub LoadGamePatch(tableUpdate As TableUpdate(Of FObjectExport))
			' Updates are applied in ascending index order. New ones are created and appended as
			' rows; existing ones are looked up by index in the package and renamed to the patch's
			' name.
			For Each update As TableEntryUpdate(Of FObjectExport) In tableUpdate.Entries.OrderBy(Function(entry) entry.Index).ToArray()
				If update.IsNew Then
					Dim adapter = _package.CreateObjectExportEntry(update.Value)
					AddExport(adapter)
				Else
					Dim adapter = _package.ObjectExports(update.Index)
					RenameExport(adapter, update.Value.ObjectName)
				End If
			Next
		End Sub
		Public Sub AddExport(adapter As IObjectExportAdapter) Implements IObjectExportManager.AddExport
			AddEntry(adapter)
		End Sub
		Public Sub RenameExport(adapter As IObjectExportAdapter, nameIndex As UNameIndex) Implements IObjectExportManager.RenameExport
			GetItem(adapter).Rename(nameIndex)
		End Sub
		Public Sub RemoveExport(adapter As IObjectExportAdapter) Implements IObjectExportManager.RemoveExport
			Dim vm = GetItem(adapter)
			RemoveEntry(vm)
		End Sub
		Public Sub DeleteExport(adapter As IObjectExportAdapter) Implements IObjectExportManager.DeleteExport
			GetItem(adapter).Delete()
		End Sub
		Public Sub RestoreExport(adapter As IObjectExportAdapter) Implements IObjectExportManager.RestoreExport
			GetItem(adapter).Restore()
		End Sub
		Protected Overrides Function IsFiltered(item As ObjectExportViewModel, searchFilter As String) As Boolean
			' Compares the lowercased group path with the search text as it is passed in.
			Return item.GroupPath.ToLower().Contains(searchFilter)
		End Function
		Protected Overrides Function GetSubFilteredItems(items As IEnumerable(Of ObjectExportViewModel), isFiltering As Boolean) As IEnumerable(Of ObjectExportViewModel)
			' An empty class filter leaves the set unchanged; otherwise the class name is matched
			' as a case-insensitive substring.
			If String.IsNullOrEmpty(_classSearchFilter) Then Return items
			Return items.Where(Function(x) x.ClassName.ToLower.Contains(_classSearchFilter.ToLower))
		End Function
		Protected Overrides Sub AddPackageEntry(package As IPackageAdapter, entry As IObjectExportAdapter)
			package.AddObjectExportEntry(entry)
		End Sub
		Protected Overrides Sub RemovePackageEntry(package As IPackageAdapter, entryIndex As Integer, vm As ObjectExportViewModel)
			' Removes by the row's adapter rather than by the entry position.
			package.RemoveObjectExportEntry(vm.Adapter)
		End Sub
		Protected Overrides Function CreateSummaryViewModel(index As Integer, item As IObjectExportAdapter, profile As IPackageProfile, isNew As Boolean) As ObjectExportViewModel
			Return New ObjectExportViewModel(index, _package, item, isNew)
		End Function
		Protected Overrides Function GetPackageEntries(package As IPackageAdapter) As IEnumerable(Of IObjectExportAdapter)
			Return package.ObjectExports
		End Function

		Private Function GetItem(adapter As IObjectExportAdapter) As ObjectExportViewModel
			' Matches by reference identity, so an adapter equal to a row's but not the same
			' instance finds nothing and returns Nothing.
			Return _items.FirstOrDefault(Function(x) ReferenceEquals(x.Adapter, adapter))
		End Function

#End Region

	End Class
End Namespace
