' Reads and writes the package summary as one ordered run of fields. The leading part goes to
' FPackageFileSummaryHeader, and the name, export and import descriptors go to
' FPackageFileSummaryArrays, which shares the same header instance. Every later field is optional,
' gated by a profile.Summary flag or byte count, and unknown byte runs are kept so WriteData can
' emit them again. ReadData records the stream positions of the depends offset, serialized offset
' and compression flag. The UpdateAndWrite methods later patch those values in place through
' package.CreateDataWriter, so ReadData must run before any of them.
Imports UPK.Utils.Compressions
Imports UPK.Utils.Core
Imports UPK.Utils.IO
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.PackageProfiles

Namespace Packages
	Public Class FPackageFileSummary
		Inherits FileDataBase

		''' <summary>
		''' Created once in the constructor and handed to _arrays, so both objects see the same
		''' PackageFlags and Midway data once the header is read.
		''' </summary>
		Private _header As FPackageFileSummaryHeader
		Private _arrays As FPackageFileSummaryArrays


		Private _dependsOffset As UDataBlockOffset
		''' <summary>
		''' Positions captured in ReadData just before each offset is read. UpdateAndWriteOffsets
		''' writes the shifted values back to exactly these spots.
		''' </summary>
		Private _dependsOffsetPosition As Long

		Private _serializedOffset As UDataBlockOffset
		Private _serializedOffsetPosition As Long
		Private _unknownBytes_AfterSerializedOffset As Byte()

		Private _unknownInt32_BeforeGuid As Integer
		Private _guid As FGuid


		Private _generations As TArray(Of FGenerationInfo)

		Private _unknownBytes_AfterGenerations As Byte()

		Private _engineVersion As Integer
		Private _cookerVersion As Integer

		Private _unknownBytes_AfterCooker As Byte()

		Private _unknownBytes_AfterFStringDictionary As Byte()
		Private _fStringDictionary As TArray(Of FStringKVP)

		''' <summary>
		''' _compressionFlag holds the value mapped through the profile. _compressionFlagsInt32
		''' holds the integer that WriteData emits. _compressionFlagOffset is where that integer
		''' sits in the package stream.
		''' </summary>
		Private _compressionFlag As CompressionFlag
		Private _compressionFlagsInt32 As Integer
		Private _compressionFlagOffset As Long

		''' <summary>
		''' _arrays is built after _header because it keeps a reference to this header instance.
		''' </summary>
		Public Sub New()
			_header = New FPackageFileSummaryHeader()
			_arrays = New FPackageFileSummaryArrays(_header)
		End Sub

		Public ReadOnly Property CompressionFlag As CompressionFlag
			Get
				Return _compressionFlag
			End Get
		End Property

		Public ReadOnly Property HeaderSize As Integer
			Get
				Return _header.HeaderSize
			End Get
		End Property

		Public ReadOnly Property NameArray As UDataBlockArray
			Get
				Return _arrays.NameArray
			End Get
		End Property

		Public ReadOnly Property ImportArray As UDataBlockArray
			Get
				Return _arrays.ImportArray
			End Get
		End Property

		Public ReadOnly Property ExportArray As UDataBlockArray
			Get
				Return _arrays.ExportArray
			End Get
		End Property

		Public ReadOnly Property DependsOffset As UDataBlockOffset
			Get
				Return _dependsOffset
			End Get
		End Property

		Public ReadOnly Property SerializedOffset As UDataBlockOffset
			Get
				Return _serializedOffset
			End Get
		End Property

		''' <summary>
		''' Sums what WriteData would emit under this profile. Optional objects that are still
		''' Nothing are skipped, each plain integer counts 4 bytes, and unknown runs count the
		''' profile's byte counts directly. For example, if only the engine version, cooker version
		''' and compression flag are enabled beyond the header and arrays, the tail adds 4 + 4 + 4 =
		''' 12 bytes.
		''' </summary>
		Public Overrides Function GetCalculatedLocalDataSize(profile As IPackageProfile) As Long
			Dim length As Long = 0

			length += _header.GetCalculatedLocalDataSize(profile)

			length += _arrays.GetCalculatedLocalDataSize(profile)

			If profile.Summary.HasDependsOffset AndAlso _dependsOffset IsNot Nothing Then
				length += _dependsOffset.GetCalculatedLocalDataSize(profile)
			End If

			If profile.Summary.HasSerializedOffset AndAlso _serializedOffset IsNot Nothing Then
				length += _serializedOffset.GetCalculatedLocalDataSize(profile)
			End If

			length += profile.Summary.UnknownByteCount_AfterSerializedOffset

			If profile.Summary.HasUnknownInt32_BeforeGuid Then
				length += 4
			End If

			If profile.Summary.HasGuid AndAlso _guid IsNot Nothing Then
				length += _guid.GetCalculatedLocalDataSize(profile)
			End If

			If profile.Summary.HasGenerations AndAlso _generations IsNot Nothing Then
				length += _generations.GetCalculatedLocalDataSize(profile)
			End If

			length += profile.Summary.UnknownByteCount_AfterGenerations

			If profile.Summary.HasEngineVersion Then
				length += 4
			End If

			If profile.Summary.HasCookerVersion Then
				length += 4
			End If

			length += profile.Summary.UnknownByteCount_AfterCookerVersion

			If profile.Summary.HasFStringDictionary_AfterCookerVersion AndAlso _fStringDictionary IsNot Nothing Then
				length += _fStringDictionary.GetCalculatedLocalDataSize(profile)
			End If

			length += profile.Summary.UnknownByteCount_AfterFStringDictionary

			If profile.Summary.HasCompressionFlagsAndChunks Then
				length += 4
			End If

			Return length
		End Function

		''' <summary>
		''' These three forwarders hand the change to _arrays. It updates the descriptor in memory
		''' and rewrites it at the position recorded during reading.
		''' </summary>
		Public Sub UpdateAndWriteNameOffsetAndCount(package As UPKPackage, offset As Long, count As Integer, profile As IPackageProfile)
			_arrays.UpdateAndWriteNameOffsetAndCount(package, offset, count, profile)
		End Sub

		Public Sub UpdateAndWriteObjectImportOffsetAndCount(package As UPKPackage, offset As Long, count As Integer, profile As IPackageProfile)
			_arrays.UpdateAndWriteObjectImportOffsetAndCount(package, offset, count, profile)
		End Sub

		Public Sub UpdateAndWriteObjectExportOffsetAndCount(package As UPKPackage, offset As Long, count As Integer, profile As IPackageProfile)
			_arrays.UpdateAndWriteObjectExportOffsetAndCount(package, offset, count, profile)
		End Sub

		''' <summary>
		''' The header owns the size field, so the increment is passed through to it unchanged.
		''' </summary>
		Public Sub UpdateHeaderSize(package As UPKPackage, increment As Long, profile As IPackageProfile)
			_header.UpdateSize(package, increment, profile)
		End Sub

		''' <summary>
		''' Does nothing unless the profile has compression flags and chunks. Otherwise it updates
		''' both cached forms of the flag and overwrites the four bytes at the recorded position, so
		''' a later WriteData emits the same integer.
		''' </summary>
		Public Sub UpdateAndWriteCompressionFlag(package As UPKPackage, compressionFlag As CompressionFlag, profile As IPackageProfile)
			If profile.Summary.HasCompressionFlagsAndChunks Then
				_compressionFlag = compressionFlag
				_compressionFlagsInt32 = CInt(_compressionFlag)

				Using writer As IUBinaryWriter = package.CreateDataWriter(_compressionFlagOffset)
					writer.WriteInt32(_compressionFlag)
				End Using
			End If
		End Sub

		''' <summary>
		''' Used after bytes are inserted or removed at minOffset. Only offsets strictly greater
		''' than minOffset are moved by shift and rewritten, and an offset equal to minOffset stays.
		''' For example, with minOffset 1000 and shift 64, a depends offset of 1200 becomes 1264,
		''' while a serialized offset of 900 is left alone and not rewritten.
		''' </summary>
		Public Sub UpdateAndWriteOffsets(package As UPKPackage, minOffset As Long, shift As Long, profile As IPackageProfile)
			_arrays.UpdateAndWriteOffsets(package, minOffset, shift, profile)

			' Relies on _dependsOffset and its position having been set by ReadData under a
			' profile with the same HasDependsOffset setting.
			If profile.Summary.HasDependsOffset AndAlso _dependsOffset.Offset > minOffset Then
				_dependsOffset.Offset += shift

				Using writer As IUBinaryWriter = package.CreateDataWriter(_dependsOffsetPosition)
					_dependsOffset.Write(writer, profile)
				End Using
			End If

			If profile.Summary.HasSerializedOffset AndAlso _serializedOffset.Offset > minOffset Then
				_serializedOffset.Offset += shift

				Using writer As IUBinaryWriter = package.CreateDataWriter(_serializedOffsetPosition)
					_serializedOffset.Write(writer, profile)
				End Using
			End If
		End Sub

		Public Sub Print(profile As IPackageProfile)
			_header.Print(profile)
			_arrays.Print(profile)
			If profile.Summary.HasDependsOffset Then
			End If

			If profile.Summary.HasSerializedOffset Then
			End If
			Dim i As Integer = profile.Summary.UnknownByteCount_AfterSerializedOffset

			If profile.Summary.HasUnknownInt32_BeforeGuid Then
			End If

			If profile.Summary.HasGuid Then
			End If
			If profile.Summary.HasGenerations Then
				For Each generationInfo As FGenerationInfo In _generations.Items
				Next generationInfo
			End If
			Dim j As Integer = profile.Summary.UnknownByteCount_AfterGenerations

			If profile.Summary.HasEngineVersion Then
			End If

			If profile.Summary.HasCookerVersion Then
			End If
			Dim k As Integer = profile.Summary.UnknownByteCount_AfterCookerVersion

			If profile.Summary.HasFStringDictionary_AfterCookerVersion Then
			End If
			Dim l As Integer = profile.Summary.UnknownByteCount_AfterFStringDictionary
		End Sub

		''' <summary>
		''' Fields are read strictly in file order with no seeking. A wrong flag or byte count in
		''' the profile therefore shifts every later field. Unsupported profiles throw before
		''' anything is read.
		''' </summary>
		Protected Overrides Sub ReadData(reader As IUBinaryReader, profile As IPackageProfile)
			If Not profile.Summary.IsSupported Then Throw New NotSupportedException(profile.Summary.UnsupportedProfileMessage)

			_header.Read(reader, profile)

			_arrays.Read(reader, profile)

			If profile.Summary.HasDependsOffset Then
				' Captured before Read so the value's start can later be overwritten in place.
				_dependsOffsetPosition = reader.Position
				_dependsOffset = New UDataBlockOffset()
				_dependsOffset.Read(reader, profile)
			End If
			If profile.Summary.HasSerializedOffset Then
				_serializedOffsetPosition = reader.Position
				_serializedOffset = New UDataBlockOffset()
				' The 64-bit switch is set before Read so the offset is read with the width the
				' profile asks for.
				_serializedOffset.IsOffset64 = profile.Summary.HasSerializedOffset64
				_serializedOffset.Read(reader, profile)
			End If
			If profile.Summary.UnknownByteCount_AfterSerializedOffset > 0 Then
				_unknownBytes_AfterSerializedOffset = reader.ReadBytes(profile.Summary.UnknownByteCount_AfterSerializedOffset)
			End If

			If profile.Summary.HasUnknownInt32_BeforeGuid Then
				_unknownInt32_BeforeGuid = reader.ReadInt32(IODataType.Any)
			End If

			If profile.Summary.HasGuid Then
				_guid = New FGuid()
				_guid.Read(reader, profile)
			End If

			If profile.Summary.HasGenerations Then
				_generations = New TArray(Of FGenerationInfo)()
				' Set before reading so each generation entry is read with or without its GUID
				' according to the profile. WriteData sets it again before writing.
				_generations.HasGuid = profile.Summary.HasGenerationsGuid
				_generations.Read(reader, profile)
			End If
			If profile.Summary.UnknownByteCount_AfterGenerations > 0 Then
				_unknownBytes_AfterGenerations = reader.ReadBytes(profile.Summary.UnknownByteCount_AfterGenerations)
			End If

			If profile.Summary.HasEngineVersion Then
				_engineVersion = reader.ReadInt32(IODataType.Any)
			End If

			If profile.Summary.HasCookerVersion Then
				_cookerVersion = reader.ReadInt32(IODataType.Any)
			End If
			If profile.Summary.UnknownByteCount_AfterCookerVersion > 0 Then
				_unknownBytes_AfterCooker = reader.ReadBytes(profile.Summary.UnknownByteCount_AfterCookerVersion)
			End If

			If profile.Summary.HasFStringDictionary_AfterCookerVersion Then
				_fStringDictionary = New TArray(Of FStringKVP)()
				_fStringDictionary.Read(reader, profile)
			End If
			If profile.Summary.UnknownByteCount_AfterFStringDictionary > 0 Then
				_unknownBytes_AfterFStringDictionary = reader.ReadBytes(profile.Summary.UnknownByteCount_AfterFStringDictionary)
			End If

			If profile.Summary.HasCompressionFlagsAndChunks Then
				' Recorded so UpdateAndWriteCompressionFlag can overwrite this integer later
				' without rewriting the summary.
				_compressionFlagOffset = reader.Position

				_compressionFlagsInt32 = reader.ReadInt32(IODataType.Any)

				' The raw integer is mapped through the profile first, and the mapped value is
				' then passed to CompressionFlags.Validate.
				_compressionFlag = CompressionFlags.GetCompressionFlag(_compressionFlagsInt32, profile)

				CompressionFlags.Validate(_compressionFlag)
			End If
		End Sub

		''' <summary>
		''' Emits the same sequence as ReadData. Optional objects are written without null checks,
		''' so they must have been read under a profile with the same flags.
		''' </summary>
		Protected Overrides Sub WriteData(writer As IUBinaryWriter, profile As IPackageProfile)
			If Not profile.Summary.IsSupported Then Throw New NotSupportedException(profile.Summary.UnsupportedProfileMessage)

			_header.Write(writer, profile)

			_arrays.Write(writer, profile)

			If profile.Summary.HasDependsOffset Then
				_dependsOffset.Write(writer, profile)
			End If
			If profile.Summary.HasSerializedOffset Then
				_serializedOffset.Write(writer, profile)
			End If
			If profile.Summary.UnknownByteCount_AfterSerializedOffset > 0 Then
				writer.WriteBytes(_unknownBytes_AfterSerializedOffset)
			End If

			If profile.Summary.HasUnknownInt32_BeforeGuid Then
				writer.WriteInt32(_unknownInt32_BeforeGuid)
			End If

			If profile.Summary.HasGuid Then
				_guid.Write(writer, profile)
			End If

			If profile.Summary.HasGenerations Then
				_generations.HasGuid = profile.Summary.HasGenerationsGuid
				_generations.Write(writer, profile)
			End If
			If profile.Summary.UnknownByteCount_AfterGenerations > 0 Then
				writer.WriteBytes(_unknownBytes_AfterGenerations)
			End If

			If profile.Summary.HasEngineVersion Then
				writer.WriteInt32(_engineVersion)
			End If

			If profile.Summary.HasCookerVersion Then
				writer.WriteInt32(_cookerVersion)
			End If

			If profile.Summary.UnknownByteCount_AfterCookerVersion > 0 Then
				writer.WriteBytes(_unknownBytes_AfterCooker)
			End If

			If profile.Summary.HasFStringDictionary_AfterCookerVersion Then
				_fStringDictionary.Write(writer, profile)
			End If
			If profile.Summary.UnknownByteCount_AfterFStringDictionary > 0 Then
				writer.WriteBytes(_unknownBytes_AfterFStringDictionary)
			End If

			If profile.Summary.HasCompressionFlagsAndChunks Then
				' Writes _compressionFlagsInt32, which holds either the integer read from the file
				' or the one set by UpdateAndWriteCompressionFlag. Validate runs only after the
				' write.
				writer.WriteInt32(_compressionFlagsInt32)

				CompressionFlags.Validate(_compressionFlag)
			End If
		End Sub
	End Class
End Namespace
