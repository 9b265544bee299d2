' Reads, writes and sizes a length-prefixed list of package records whose element type can be
' created empty and can read itself. A 32-bit count comes first, then an optional GUID, then each
' element in turn. The bulk variant adds a per-element byte size ahead of the count when the
' package profile asks for it, and checks each element it reads against that size. Count is kept
' as its own property beside Items because writing emits Count and loops over that many items, so
' the edit methods update both together. Offset shifts, name, object and offset-record queries and
' porting are delegated to each element and the results flattened.
Imports System.Runtime.CompilerServices
Imports UPK.Utils.BinaryExports
Imports UPK.Utils.Core
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.PackageProfiles

Namespace Core
	Public Class TArray(Of TItem As {New, IFileData})
		Inherits FileDataBase

		''' <summary>
		''' Count is written as the length prefix and bounds the write loop, so it must equal
		''' Items.Count before WriteData runs; edit through AddItem, RemoveItem, ReplaceItems or
		''' Clear rather than through Items directly.
		''' </summary>
		Public Property Count As Integer

		''' <summary>
		''' Must be set before reading: when true, an FGuid is read right after the count, and on
		''' writing Guid is emitted at that same place.
		''' </summary>
		Public Property HasGuid As Boolean

		Public Property Guid As FGuid

		Public Property Items As List(Of TItem) = New List(Of TItem)

		Public Property CountDataSize As Integer = 4

#Region "Edit"
		Public Sub AddItem(item As TItem)
			Count += 1
			Items.Add(item)
		End Sub

		'''<summary>IMPORTANT: at the moment, cannot Port items.</summary>
		Public Overridable Sub ReplaceItems(items As IEnumerable(Of TItem), profile As IPackageProfile)
			Count = items.Count
			Me.Items.Clear()
			Me.Items.AddRange(items)
		End Sub

		Public Sub RemoveItem(index As Integer)
			Count -= 1
			Items.RemoveAt(index)
		End Sub

		Public Sub Clear()
			Count = 0
			Items.Clear()
		End Sub
#End Region

#Region "FileDataBase Members"
		''' <summary>
		''' Size is the 4-byte count, plus the GUID when present, plus each item's own computed
		''' size, so items of varying size are summed one by one. E.g. no GUID and three 2-byte
		''' items give 4 + 6 = 10.
		''' </summary>
		Public Overrides Function GetCalculatedLocalDataSize(profile As IPackageProfile) As Long
			Dim size = 4L
			If HasGuid AndAlso Guid IsNot Nothing Then
				size += Guid.GetCalculatedLocalDataSize(profile)
			End If

			' ACTUALLY dynamic because items can be dynamic
			size += Items.Sum(Function(x) x.GetCalculatedLocalDataSize(profile))
			Return size
		End Function

		''' <summary>
		''' The base shift runs first, then each item shifts its own stored offsets by the same
		''' amount.
		''' </summary>
		Public Overrides Sub ShiftLocalOffsets(increment As Long, profile As IPackageProfile)
			MyBase.ShiftLocalOffsets(increment, profile)

			Items.ForEach(Sub(x) x.ShiftLocalOffsets(increment, profile))
		End Sub

		Public Overrides Function GetLocalOffsetRecords(profile As IPackageProfile) As IEnumerable(Of ILocalOffsetRecord)
			Return Items.SelectMany(Function(x) x.GetLocalOffsetRecords(profile)).ToArray()
		End Function

		Public Overrides Function GetNameIndices(profile As IPackageProfile) As IEnumerable(Of UNameIndex)
			Return Items.SelectMany(Function(x) x.GetNameIndices(profile)).ToArray()
		End Function

		Public Overrides Function GetObjectReferences(profile As IPackageProfile) As IEnumerable(Of UObjectReference)
			Return Items.SelectMany(Function(x) x.GetObjectReferences(profile)).ToArray()
		End Function

		''' <summary>
		''' Reads like Read, but rejects the count before any item is built: it must not be
		''' negative, and count × fixedItemSize must fit between the current position and
		''' _maxOffset, which counts as inclusive. E.g. with _maxOffset 99 and the reader at 92
		''' there are 8 bytes left, so a count of 3 with 4-byte items (12 bytes) throws. The check
		''' runs right after the count is read, before the GUID.
		''' </summary>
		Public Sub SafeRead(reader As IO.Readers.IUBinaryReader, profile As PackageProfiles.IPackageProfile, fixedItemSize As Integer, _maxOffset As Long, arrayName As String)
			Read(reader, profile, AddressOf DefaultItemReadAction, Sub(itemCount)
																	   If itemCount < 0 Then Throw New InvalidOperationException($"{arrayName}:Invalid array count {itemCount}")
																	   Dim remaining = _maxOffset - reader.Position + 1
																	   If remaining < itemCount * fixedItemSize Then Throw New InvalidOperationException($"{arrayName}: cannot read {itemCount}x{fixedItemSize}B. Remaining size is {remaining}B")
																   End Sub)
		End Sub

		Public Overrides Sub Read(reader As IO.Readers.IUBinaryReader, profile As PackageProfiles.IPackageProfile)
			Read(reader, profile, AddressOf DefaultItemReadAction)
		End Sub

		Private Sub DefaultItemReadAction(item As TItem, reader As IO.Readers.IUBinaryReader, profile As IPackageProfile)
			item.Read(reader, profile)
		End Sub

		''' <summary>
		''' Records the start position so that EndRead gets the span the whole array occupied;
		''' validateCount, when given, sees the raw count before any item is created.
		''' </summary>
		Public Overloads Sub Read(reader As IO.Readers.IUBinaryReader, profile As PackageProfiles.IPackageProfile, itemReadAction As Action(Of TItem, IO.Readers.IUBinaryReader, IPackageProfile), Optional validateCount As Action(Of Integer) = Nothing)
			Dim startPos = reader.Position
			ReadDataWithAction(reader, profile, itemReadAction, validateCount)
			EndRead(startPos, reader.Position, profile)
		End Sub

		Public Overrides Function Port(originalProfile As PackageProfiles.IPackageProfile, targetProfile As PackageProfiles.IPackageProfile) As IEnumerable(Of String)
			Return Items.SelectMany(Function(x) x.Port(originalProfile, targetProfile)).ToArray()
		End Function

		Protected Overrides Sub ReadData(reader As IO.Readers.IUBinaryReader, profile As PackageProfiles.IPackageProfile)
			ReadDataWithAction(reader, profile, AddressOf DefaultItemReadAction)
		End Sub

		''' <summary>
		''' Each element is created with New, filled by itemReadAction, passed to OnItemRead and
		''' then added. Items is appended to and never cleared here.
		''' </summary>
		Protected Overridable Sub ReadDataWithAction(reader As IO.Readers.IUBinaryReader, profile As PackageProfiles.IPackageProfile, itemReadAction As Action(Of TItem, IO.Readers.IUBinaryReader, IPackageProfile), Optional validateCount As Action(Of Integer) = Nothing)
			Count = reader.ReadInt32
			If validateCount IsNot Nothing Then validateCount(Count)
			If Count < 0 Then Throw New InvalidOperationException($"Invalid array count {Count}")

			If HasGuid Then
				Guid = New FGuid
				Guid.Read(reader, profile)
			End If

			For i = 0 To Count - 1
				Dim item As TItem = New TItem
				itemReadAction(item, reader, profile)
				OnItemRead(item, profile)
				Items.Add(item)
			Next
		End Sub

		''' <summary>
		''' Hook called after each element is read and before it is added. It does nothing here;
		''' TBulkArray uses it to check element sizes.
		''' </summary>
		Protected Overridable Sub OnItemRead(item As TItem, profile As PackageProfiles.IPackageProfile)

		End Sub

		''' <summary>
		''' Writes the count, the optional GUID, then the first Count items in order, mirroring
		''' ReadDataWithAction.
		''' </summary>
		Protected Overrides Sub WriteData(writer As IO.Writers.IUBinaryWriter, profile As PackageProfiles.IPackageProfile)
			writer.WriteInt32(Count)
			If HasGuid Then Guid.Write(writer, profile)

			For i = 0 To Count - 1
				Items(i).Write(writer, profile)
			Next
		End Sub
#End Region
	End Class

	''' <summary>
	''' Array variant in which the profile can require a 32-bit element byte size written ahead of
	''' the count.
	''' </summary>
	Public Class TBulkArray(Of TItem As {New, IFileData})
		Inherits TArray(Of TItem)

		''' <summary>
		''' Byte size of one element as stored in the file. A value of zero turns off the
		''' per-element check in OnItemRead.
		''' </summary>
		Public Property ItemSize As Integer

#Region "Edit"
		''' <summary>
		''' Adds 4 bytes for the element-size field only when the profile has that field.
		''' </summary>
		Public Overrides Function GetCalculatedLocalDataSize(profile As IPackageProfile) As Long
			Dim size = MyBase.GetCalculatedLocalDataSize(profile)
			If profile.TBulkArray.HasElementSize Then size += 4
			Return size
		End Function

		''' <summary>
		''' Takes the element size from the first new item, so items must not be empty, because
		''' First throws on an empty sequence.
		''' </summary>
		Public Overrides Sub ReplaceItems(items As IEnumerable(Of TItem), profile As IPackageProfile)
			ItemSize = items.First().GetCalculatedLocalDataSize(profile)
			MyBase.ReplaceItems(items, profile)
		End Sub
#End Region

#Region "PackageIO"
		''' <summary>
		''' ItemSize is recomputed from the first item under the target profile only when the target
		''' has the size field and the source lacked it. An empty array keeps its current ItemSize.
		''' </summary>
		Public Overrides Function Port(originalProfile As IPackageProfile, targetProfile As IPackageProfile) As IEnumerable(Of String)
			Dim results As List(Of String) = New List(Of String)
			results.AddRange(MyBase.Port(originalProfile, targetProfile))
			If originalProfile.TBulkArray.HasElementSize <> targetProfile.TBulkArray.HasElementSize AndAlso targetProfile.TBulkArray.HasElementSize Then
				If Me.Items.Any Then
					ItemSize = Me.Items.First().GetCalculatedLocalDataSize(targetProfile)
				End If
			End If
			Return results
		End Function

		''' <summary>
		''' The size field comes before the count, so it is read before the base read runs.
		''' </summary>
		Protected Overrides Sub ReadDataWithAction(reader As IO.Readers.IUBinaryReader, profile As PackageProfiles.IPackageProfile, itmReadAction As Action(Of TItem, IO.Readers.IUBinaryReader, IPackageProfile), Optional validateCount As Action(Of Integer) = Nothing)
			If profile.TBulkArray.HasElementSize Then
				ItemSize = reader.ReadInt32
				If ItemSize < 0 Then Throw New InvalidOperationException($"Invalid TBulkArray item size {ItemSize}")
			End If
			MyBase.ReadDataWithAction(reader, profile, itmReadAction, validateCount)
		End Sub

		''' <summary>
		''' Compares each element's computed size with ItemSize through ValidateReadSize. The check
		''' is skipped when the profile has no size field or when ItemSize is 0.
		''' </summary>
		Protected Overrides Sub OnItemRead(item As TItem, profile As IPackageProfile)
			If profile.TBulkArray.HasElementSize Then
				Dim readSize = item.GetCalculatedLocalDataSize(profile)
				If ItemSize <> 0 Then
					IO.Validation.ValidateReadSize(GetType(TItem), readSize, ItemSize)
				End If
			End If
		End Sub

		Protected Overrides Sub WriteData(writer As IUBinaryWriter, profile As IPackageProfile)
			If profile.TBulkArray.HasElementSize Then writer.WriteInt32(ItemSize)
			MyBase.WriteData(writer, profile)
		End Sub
#End Region
	End Class

End Namespace
