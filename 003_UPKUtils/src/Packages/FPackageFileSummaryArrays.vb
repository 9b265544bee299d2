' Reads and writes the summary's name, export and import array descriptors, in that order. Raw
' byte runs after the export and import descriptors are kept, along with an extra run that depends
' on the shared header's Midway data. The header given to the constructor is the instance the
' summary reads first, so its PackageFlags and Midway values are loaded before ReadData runs here.
' ReadData records where each descriptor starts. The UpdateAndWrite methods change a descriptor's
' offset or count in memory, then rewrite it at that position through package.CreateDataWriter.
Imports UPK.Utils.Core
Imports UPK.Utils.IO
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.PackageProfiles

Namespace Packages
	Public Class FPackageFileSummaryArrays
		Inherits FileDataBase

		''' <summary>
		''' Consulted only for PackageFlags and the Midway version; this class never reads or writes
		''' the header itself.
		''' </summary>
		Private ReadOnly _header As FPackageFileSummaryHeader

		''' <summary>
		''' Each descriptor's start position is set in ReadData, so the patch methods only work
		''' after reading.
		''' </summary>
		Private _nameArrayOffsetPosition As Long
		Private ReadOnly _nameArray As UDataBlockArray

		Private ReadOnly _exportArray As UDataBlockArray
		Private _exportArrayOffsetPosition As Long
		Private _unknownBytes_AfterExportArray As Byte()

		Private ReadOnly _importArray As UDataBlockArray
		Private _importArrayOffsetPosition As Long
		Private _unknownBytes_AfterImportArray As Byte()
		''' <summary>
		''' Read only when the profile and the header's Midway version both call for it, and written
		''' back under the same conditions.
		''' </summary>
		Private _midwayBytes_AfterImportArray As Byte()

		Public Sub New(header As FPackageFileSummaryHeader)
			_nameArray = New UDataBlockArray()

			_exportArray = New UDataBlockArray()

			_importArray = New UDataBlockArray()

			_header = header
		End Sub

		Public ReadOnly Property NameArray As UDataBlockArray
			Get
				Return _nameArray
			End Get
		End Property

		Public ReadOnly Property ImportArray As UDataBlockArray
			Get
				Return _importArray
			End Get
		End Property

		Public ReadOnly Property ExportArray As UDataBlockArray
			Get
				Return _exportArray
			End Get
		End Property

		''' <summary>
		''' The descriptor keeps the IsOffset64 setting from ReadData, so it is rewritten over the
		''' same bytes it was read from. The import and export setters below follow the same
		''' pattern.
		''' </summary>
		Public Sub UpdateAndWriteNameOffsetAndCount(package As UPKPackage, offset As Long, count As Integer, profile As IPackageProfile)
			_nameArray.Offset = offset
			_nameArray.Count = count

			Using writer As IUBinaryWriter = package.CreateDataWriter(_nameArrayOffsetPosition)
				_nameArray.Write(writer, profile)
			End Using
		End Sub

		Public Sub UpdateAndWriteObjectImportOffsetAndCount(package As UPKPackage, offset As Long, count As Integer, profile As IPackageProfile)
			_importArray.Offset = offset
			_importArray.Count = count

			Using writer As IUBinaryWriter = package.CreateDataWriter(_importArrayOffsetPosition)
				_importArray.Write(writer, profile)
			End Using
		End Sub

		Public Sub UpdateAndWriteObjectExportOffsetAndCount(package As UPKPackage, offset As Long, count As Integer, profile As IPackageProfile)
			_exportArray.Offset = offset
			_exportArray.Count = count
			Using writer As IUBinaryWriter = package.CreateDataWriter(_exportArrayOffsetPosition)
				_exportArray.Write(writer, profile)
			End Using
		End Sub

		''' <summary>
		''' Each descriptor whose offset lies strictly after minOffset is shifted and rewritten; the
		''' others are not touched. For example, with minOffset 500 and shift 32, a name array at
		''' 600 moves to 632, while an import array at 500 stays.
		''' </summary>
		Public Sub UpdateAndWriteOffsets(package As UPKPackage, minOffset As Long, shift As Long, profile As IPackageProfile)
			If _nameArray.Offset > minOffset Then
				_nameArray.Offset += shift

				Using writer As IUBinaryWriter = package.CreateDataWriter(_nameArrayOffsetPosition)
					_nameArray.Write(writer, profile)
				End Using
			End If

			If _exportArray.Offset > minOffset Then
				_exportArray.Offset = _exportArray.Offset + shift

				Using writer As IUBinaryWriter = package.CreateDataWriter(_exportArrayOffsetPosition)
					_exportArray.Write(writer, profile)
				End Using
			End If

			If _importArray.Offset > minOffset Then
				_importArray.Offset = _importArray.Offset + shift

				Using writer As IUBinaryWriter = package.CreateDataWriter(_importArrayOffsetPosition)
					_importArray.Write(writer, profile)
				End Using
			End If
		End Sub

		''' <summary>
		''' Midway bytes count only under the same four conditions that ReadData and WriteData
		''' check, so this size matches what is written. A Midway header whose version is below
		''' MidwayByteCount_AfterImportArrayMinVersion adds nothing.
		''' </summary>
		Public Overrides Function GetCalculatedLocalDataSize(profile As IPackageProfile) As Long
			Dim length As Long = 0

			length += _nameArray.GetCalculatedLocalDataSize(profile)

			length += _exportArray.GetCalculatedLocalDataSize(profile)

			length += profile.Summary.Arrays.UnknownByteCount_AfterExportArray

			length += _importArray.GetCalculatedLocalDataSize(profile)

			length += profile.Summary.Arrays.UnknownByteCount_AfterImportArray

			If profile.Summary.Midway.IsMidwayEngine AndAlso _header.Midway IsNot Nothing AndAlso profile.Summary.Arrays.MidwayByteCount_AfterImportArray > 0 AndAlso _header.Midway.Version >= profile.Summary.Arrays.MidwayByteCount_AfterImportArrayMinVersion Then
				length += profile.Summary.Arrays.MidwayByteCount_AfterImportArray
			End If

			Return length
		End Function

		Public Sub Print(profile As IPackageProfile)
			Dim i As Integer = profile.Summary.Arrays.UnknownByteCount_AfterExportArray
			Dim j As Integer = profile.Summary.Arrays.UnknownByteCount_AfterImportArray

			If profile.Summary.Midway.IsMidwayEngine AndAlso _header.Midway IsNot Nothing Then
			End If
		End Sub

		''' <summary>
		''' Descriptors are read name, export, then import, and each position is recorded just
		''' before its descriptor. A raw run follows the export and import descriptors when the
		''' profile gives a positive count.
		''' </summary>
		Protected Overrides Sub ReadData(reader As IUBinaryReader, profile As IPackageProfile)
			If Not profile.Summary.Arrays.IsSupported Then Throw New NotSupportedException(profile.Summary.Arrays.UnsupportedProfileMessage)
			' The profile value acts as a bit mask, and zero disables the check. Otherwise, if
			' PackageFlags shares any bit with it, the name array's count mode is switched before
			' reading; for example, mask 8 with flags 12 gives 8, so it switches. The switch is
			' only ever set here, never cleared.
			If profile.Summary.Arrays.HasObfuscatedNameCountIfPackageFlag > 0 AndAlso (_header.PackageFlags And profile.Summary.Arrays.HasObfuscatedNameCountIfPackageFlag) <> 0 Then
				_nameArray.HasObfuscatedCount = True
			End If

			_nameArrayOffsetPosition = reader.Position
			' The 64-bit switch is set on each descriptor before Read so its offset width follows
			' the profile.
			_nameArray.IsOffset64 = profile.Summary.Arrays.HasOffsets64
			_nameArray.Read(reader, profile)

			_exportArrayOffsetPosition = reader.Position
			_exportArray.IsOffset64 = profile.Summary.Arrays.HasOffsets64
			_exportArray.Read(reader, profile)
			If profile.Summary.Arrays.UnknownByteCount_AfterExportArray > 0 Then
				_unknownBytes_AfterExportArray = reader.ReadBytes(profile.Summary.Arrays.UnknownByteCount_AfterExportArray)
			End If

			_importArrayOffsetPosition = reader.Position
			_importArray.IsOffset64 = profile.Summary.Arrays.HasOffsets64
			_importArray.Read(reader, profile)
			If profile.Summary.Arrays.UnknownByteCount_AfterImportArray > 0 Then
				_unknownBytes_AfterImportArray = reader.ReadBytes(profile.Summary.Arrays.UnknownByteCount_AfterImportArray)
			End If

			' The Midway run needs four things: the engine flag, a header Midway object, a
			' positive byte count, and a header version at or above the profile minimum.
			If profile.Summary.Midway.IsMidwayEngine AndAlso _header.Midway IsNot Nothing Then
				If profile.Summary.Arrays.MidwayByteCount_AfterImportArray > 0 AndAlso _header.Midway.Version >= profile.Summary.Arrays.MidwayByteCount_AfterImportArrayMinVersion Then
					_midwayBytes_AfterImportArray = reader.ReadBytes(profile.Summary.Arrays.MidwayByteCount_AfterImportArray)
				End If
			End If
		End Sub

		''' <summary>
		''' Mirrors ReadData, repeating the mask check and the 64-bit settings so each descriptor is
		''' encoded the same way it was read.
		''' </summary>
		Protected Overrides Sub WriteData(writer As IUBinaryWriter, profile As IPackageProfile)
			If Not profile.Summary.Arrays.IsSupported Then Throw New NotSupportedException(profile.Summary.Arrays.UnsupportedProfileMessage)
			If profile.Summary.Arrays.HasObfuscatedNameCountIfPackageFlag > 0 AndAlso (_header.PackageFlags And profile.Summary.Arrays.HasObfuscatedNameCountIfPackageFlag) <> 0 Then
				_nameArray.HasObfuscatedCount = True
			End If

			_nameArray.IsOffset64 = profile.Summary.Arrays.HasOffsets64
			_nameArray.Write(writer, profile)

			_exportArray.IsOffset64 = profile.Summary.Arrays.HasOffsets64
			_exportArray.Write(writer, profile)
			If profile.Summary.Arrays.UnknownByteCount_AfterExportArray > 0 Then
				writer.WriteBytes(_unknownBytes_AfterExportArray)
			End If

			_importArray.IsOffset64 = profile.Summary.Arrays.HasOffsets64
			_importArray.Write(writer, profile)
			If profile.Summary.Arrays.UnknownByteCount_AfterImportArray > 0 Then
				writer.WriteBytes(_unknownBytes_AfterImportArray)
			End If

			If profile.Summary.Midway.IsMidwayEngine AndAlso _header.Midway IsNot Nothing Then
				If profile.Summary.Arrays.MidwayByteCount_AfterImportArray > 0 AndAlso _header.Midway.Version >= profile.Summary.Arrays.MidwayByteCount_AfterImportArrayMinVersion Then
					writer.WriteBytes(_midwayBytes_AfterImportArray)
				End If
			End If
		End Sub
	End Class
End Namespace
