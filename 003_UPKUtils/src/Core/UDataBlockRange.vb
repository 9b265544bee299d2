' Describes a block of a file as an offset and a size, stored offset-first or size-first as chosen
' at construction, with 32- or 64-bit fields. An exclusive end offset is kept alongside, and the
' Size and EndOffset setters adjust each other, while Offset alone moves without touching them. In
' the size-first layout the offset can be left out of the file when the size is zero. Containment,
' overlap and gap queries go to the Offsets helpers.
Imports System.Runtime.CompilerServices
Imports UPK.Utils.IO
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.PackageProfiles

Namespace Core
	Public Class UDataBlockRange
		Inherits FileDataBase
		Implements IO.IOffset, IO.IDataRange
		Private ReadOnly _format As UDataBlockFormat
		''' <summary>equals to <see cref="Offset"/> + <see cref="Size"/></summary>
		Private _endOffset As Long
		Private _size As Long

		Public Property HasOffsets64 As Boolean

		Public Property HasSize64 As Boolean

		Public Property HasOffsetIfZeroSize As Boolean = True

		Public Property Offset As Long Implements IO.IOffset.Offset

		''' <summary>
		''' Setting Size moves the end by the same delta and leaves Offset alone. E.g. Offset 100
		''' with Size 20 (end 120), set to Size 30, gives end 130.
		''' </summary>
		Public Property Size As Long Implements IO.IDataRange.Size
			Get
				Return _size
			End Get
			Set(value As Long)
				_endOffset += value - _size
				_size = value
			End Set
		End Property

		''' <summary>
		''' The reverse of Size: setting EndOffset changes Size by the delta and leaves Offset as it
		''' is.
		''' </summary>
		Public Property EndOffset As Long Implements IO.IDataRange.EndOffset 'exclusive
			Get
				Return _endOffset
			End Get
			Set(value As Long)
				_size += value - _endOffset
				_endOffset = value
			End Set
		End Property

		Public ReadOnly Property IsNull As Boolean Implements IO.IDataRange.IsNull
			Get
				Return Offset = 0 AndAlso _endOffset = 0
			End Get
		End Property

		Public Sub New(format As UDataBlockFormat)
			_format = format
		End Sub

		''' <summary>
		''' The fields are copied straight into _size and _endOffset so that the property setters
		''' don't shift one by the other's delta.
		''' </summary>
		Public Function Clone() As UDataBlockRange
			Return New UDataBlockRange(_format) With {.HasOffsets64 = HasOffsets64, .HasSize64 = HasSize64, .HasOffsetIfZeroSize = HasOffsetIfZeroSize,
				.Offset = Me.Offset, ._size = _size, ._endOffset = Me._endOffset}
		End Function

		Public Overrides Function GetCalculatedLocalDataSize(profile As IPackageProfile) As Long
			Dim size = 0L
			size += If(HasSize64, 8, 4)
			' Example: 32-bit size and offset give 8 bytes, or 4 when a SizeOffset range has zero
			' size and HasOffsetIfZeroSize is off.
			If _format <> UDataBlockFormat.SizeOffset OrElse HasOffsetIfZeroSize OrElse _size > 0 Then size += If(HasOffsets64, 8, 4)
			Return size
		End Function

		Public Shared Function Create(format As UDataBlockFormat, offset As Long, size As Long) As UDataBlockRange
			Return New UDataBlockRange(format) With {.Offset = offset, ._size = size, ._endOffset = Offsets.GetEndOffset(offset, size)}
		End Function

		''' <summary>
		''' Moves both ends by the same amount so that Size stays the same; the Offset setter alone
		''' would not move the end.
		''' </summary>
		Public Overrides Sub ShiftLocalOffsets(increment As Long, profile As IPackageProfile)
			If increment = 0 Then Exit Sub
			Offset += increment
			_endOffset += increment
		End Sub

		Public Overrides Function ToString() As String
			Return $"[{Offset}-{EndOffset}]:{Size}B"
		End Function

		Public Function Contains(offset As Long) As Boolean Implements IO.IDataRange.Contains
			Return Offsets.Contains(Me, offset)
		End Function

		Public Function Overlaps(dataRange As IO.IDataRange) As Boolean Implements IO.IDataRange.Overlaps
			Return Offsets.Overlaps(Me, dataRange)
		End Function

		Public Function GetGaps(dataRanges As IEnumerable(Of IO.IDataRange)) As IEnumerable(Of IO.IDataRange) Implements IO.IDataRange.GetGaps
			Return Offsets.GetGaps(Me, dataRanges)
		End Function

		''' <summary>
		''' In the size-first layout the offset is not read when the size is zero and
		''' HasOffsetIfZeroSize is off, so Offset keeps its prior value. At the end, _endOffset is
		''' recomputed from Offset and Size, replacing whatever the Size setter left there.
		''' </summary>
		Protected Overrides Sub ReadData(reader As IUBinaryReader, profile As IPackageProfile)
			Dim hasOffset = True
			If _format = UDataBlockFormat.SizeOffset Then
				ReadSize(reader)
				If Not HasOffsetIfZeroSize AndAlso Size = 0 Then hasOffset = False
			End If
			If hasOffset Then
				If HasOffsets64 Then
					Offset = reader.ReadInt64
				Else
					Offset = reader.ReadUInt32
				End If
			End If

			If _format = UDataBlockFormat.OffsetSize Then ReadSize(reader)
			_endOffset = Offsets.GetEndOffset(Offset, Size)
		End Sub

		Private Sub ReadSize(reader As IUBinaryReader)
			If HasSize64 Then
				Size = reader.ReadInt64
			Else
				Size = reader.ReadInt32
			End If
		End Sub

		Protected Overrides Sub WriteData(writer As IUBinaryWriter, profile As IPackageProfile)
			If _format = UDataBlockFormat.SizeOffset Then WriteSize(writer)
			Dim hasOffset = True
			If _format = UDataBlockFormat.SizeOffset Then hasOffset = HasOffsetIfZeroSize OrElse Size > 0
			If hasOffset Then
				If HasOffsets64 Then
					writer.WriteInt64(Offset)
				Else
					writer.WriteUInt32(Offset)
				End If
			End If
			If _format = UDataBlockFormat.OffsetSize Then WriteSize(writer)
		End Sub

		Private Sub WriteSize(writer As IUBinaryWriter)
			If HasSize64 Then
				writer.WriteInt64(Size)
			Else
				writer.WriteInt32(Size)
			End If
		End Sub
	End Class
End Namespace
