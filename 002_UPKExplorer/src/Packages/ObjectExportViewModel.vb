' Wraps one object export table entry as a table row. Class, group path, offsets, size and storage
' name are copied at construction, and later rename and delete edits are tracked. Rename changes
' the adapter at once, while Delete only marks the row; the export leaves the package in Save, and
' RestoreValue undoes both edits.
Imports UPK.Utils.Adapters
Imports UPK.Utils.Core
Imports UPK.Utils.GamePatches
Imports UPK.Utils.Packages

Namespace Packages
	Public Class ObjectExportViewModel
		Inherits TableItemViewModelBase

#Region "Fields"

		Private ReadOnly _package As IPackageAdapter
		''' <summary>
		''' Entry size under the package's profile, computed once at construction.
		''' </summary>
		Private ReadOnly _entrySize As Integer
		Private ReadOnly _value As IObjectExportAdapter
		Private _markedAsDeleted As Boolean
		''' <summary>
		''' The name at load, for undo (a copy: Rename updates the loaded name index in place).
		''' </summary>
		Private ReadOnly _originalName As UNameIndex

#End Region

#Region "Initialisation"

		Public Sub New(index As Integer, package As IPackageAdapter, value As IObjectExportAdapter, isNew As Boolean)
			MyBase.New(index, isNew)
			If value Is Nothing Then Throw New ArgumentNullException(NameOf(value))
			If package Is Nothing Then Throw New ArgumentNullException(NameOf(package))

			_value = value
			_package = package
			_entrySize = CInt(value.Value.GetCalculatedLocalDataSize(package.Profile))
			_ClassName = value.ClassName
			_GroupPath = value.GroupPath
			' A storage name is resolved only for offsets within the uncompressed data end; any
			' other offset shows "N/A".
			If value.SerializedData.Offset <= package.PackageStorage.UncompressedDataEndOffset Then
				_ObjectStorage = package.GetStorageName(value.SerializedData.Offset)
			Else
				_ObjectStorage = "N/A"
			End If
			_StartOffset = value.SerializedData.Offset
			_EndOffset = value.SerializedData.EndOffset
			_Size = value.SerializedData.Size
			_ForcedExport = value.ForcedExport
			_Adapter = value
			_originalName = value.ObjectName.NameIndex.Clone()
		End Sub

#End Region

#Region "Properties"

		Public ReadOnly Property ClassName As String
		Public ReadOnly Property GroupPath As String
		Public ReadOnly Property StartOffset As Long
		Public ReadOnly Property EndOffset As Long
		Public ReadOnly Property Size As Long
		Public ReadOnly Property ObjectStorage As String
		Public ReadOnly Property ForcedExport As Boolean
		Public ReadOnly Property Adapter As IObjectExportAdapter
		Public Overrides ReadOnly Property EntrySize As Integer
			Get
				Return _entrySize
			End Get
		End Property
		Public Property MarkedAsDeleted As Boolean
			Get
				Return _markedAsDeleted
			End Get
			Set(value As Boolean)
				If value <> _markedAsDeleted Then
					_markedAsDeleted = value
					OnPropertyChanged(NameOf(MarkedAsDeleted))
				End If
			End Set
		End Property

#End Region

#Region "Methods"

		Public Function GetEntryUpdate() As TableEntryUpdate(Of FObjectExport)
			' Takes a snapshot of the current export value with this row's index and new flag, for
			' building a patch.
			Return New TableEntryUpdate(Of FObjectExport)(Index, _value.Value, IsNew)
		End Function
		Public Sub Rename(nameIndex As UNameIndex)
			Adapter.Rename(nameIndex)
			IsDirty = True
		End Sub
		Public Sub Restore()
			' Clears the deletion mark and the dirty flag, but leaves any applied rename in place.
			MarkedAsDeleted = False
			IsDirty = False
		End Sub
		Public Sub Delete()
			MarkedAsDeleted = True
			IsDirty = True
		End Sub
		Public Overrides Sub Save()
			' A marked row removes the export from the package only now, and the row then counts
			' as clean.
			If MarkedAsDeleted Then Adapter.Delete(_package)

			IsDirty = False
		End Sub
		Protected Overrides Sub RestoreValue()
			MarkedAsDeleted = False
			' Cloning again keeps the stored original unchanged by any later in-place rename.
			Adapter.Rename(_originalName.Clone())
		End Sub

#End Region

	End Class
End Namespace
