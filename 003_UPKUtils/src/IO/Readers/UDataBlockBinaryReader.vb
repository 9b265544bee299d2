' Reads primitive values across data blocks that together cover one uncompressed offset space.
' Each read is first checked against the highest block end offset; if the current block still
' holds enough bytes the value is read from it directly, otherwise DoReadBytes gathers the bytes
' from this block and the ones after it, loading each next block by the position where the
' previous one stopped. For any endianness other than Little, values are read as raw bytes,
' reversed, and converted with BitConverter. A Seek must come before the first read so that a
' block reader exists.
Imports System.IO
Imports UPK.Utils.Data.Blocks

Namespace IO.Readers
	Public Class UDataBlockBinaryReader
		Inherits UDataBlockBinaryIOBase(Of IDataBlockReader)
		Implements IUBinaryReader

		Public Sub New(dataBlocks As IEnumerable(Of IDataBlock), endianness As Endianness)
			MyBase.New(dataBlocks, endianness)
		End Sub

		Public Function ReadByte() As Byte Implements IUBinaryReader.ReadByte
			Return Read(Function(r) r.ReadByte(), 1)
		End Function

		Function ReadBytes(count As Long) As Byte() Implements IUBinaryReader.ReadBytes
			Return DoReadBytes(count)
		End Function

		Public Function ReadInt16() As Short Implements IUBinaryReader.ReadInt16
			If _endianness = Endianness.Little Then
				Return Read(Function(r) r.ReadInt16(), 2)
			Else
				' Non-little-endian path: the two raw bytes are reversed before conversion, the
				' same scheme used for every wider type below.
				Return BitConverter.ToInt16(DoReadBytes(2).Reverse().ToArray())
			End If
		End Function

		Public Function ReadInt32(Optional dataType As IODataType = IODataType.Any) As Integer Implements IUBinaryReader.ReadInt32
			If _endianness = Endianness.Little Then
				Return Read(Function(r) r.ReadInt32(), 4)
			Else
				Return BitConverter.ToInt32(DoReadBytes(4).Reverse().ToArray())
			End If
		End Function

		Public Function ReadInt64(Optional dataType As IODataType = IODataType.Any) As Long Implements IUBinaryReader.ReadInt64
			If _endianness = Endianness.Little Then
				Return Read(Function(r) r.ReadInt64(), 8)
			Else
				Return BitConverter.ToInt64(DoReadBytes(8).Reverse().ToArray())
			End If
		End Function

		Public Function ReadUInt16() As UShort Implements IUBinaryReader.ReadUInt16
			If _endianness = Endianness.Little Then
				Return Read(Function(r) r.ReadUInt16(), 2)
			Else
				Return BitConverter.ToUInt16(DoReadBytes(2).Reverse().ToArray())
			End If
		End Function

		Public Function ReadUInt32(Optional dataType As IODataType = IODataType.Any) As UInteger Implements IUBinaryReader.ReadUInt32
			If _endianness = Endianness.Little Then
				Return Read(Function(r) r.ReadUInt32(), 4)
			Else
				Return BitConverter.ToUInt32(DoReadBytes(4).Reverse().ToArray())
			End If
		End Function

		Public Function ReadUInt64() As ULong Implements IUBinaryReader.ReadUInt64
			If _endianness = Endianness.Little Then
				Return Read(Function(r) r.ReadUInt64(), 8)
			Else
				Return BitConverter.ToUInt64(DoReadBytes(8).Reverse().ToArray())
			End If
		End Function

		Public Function ReadSingle() As Single Implements IUBinaryReader.ReadSingle
			If _endianness = Endianness.Little Then
				Return Read(Function(r) r.ReadSingle(), 4)
			Else
				Return BitConverter.ToSingle(DoReadBytes(4).Reverse().ToArray())
			End If
		End Function

		Public Function ReadDouble() As Double Implements IUBinaryReader.ReadDouble
			If _endianness = Endianness.Little Then
				Return Read(Function(r) r.ReadDouble(), 8)
			Else
				Return BitConverter.ToDouble(DoReadBytes(8).Reverse().ToArray())
			End If
		End Function

		''' <summary>
		''' Each block loaded by the base class is wrapped in a DataBlockReader.
		''' </summary>
		Protected Overrides Function CreateDataBlockIO(dataBlock As IDataBlock) As IDataBlockReader
			Return New DataBlockReader(dataBlock)
		End Function

		''' <summary>
		''' A value that fits in the current block is read directly; one straddling a boundary, such
		''' as 4 bytes with 2 left in the block, is gathered by DoReadBytes and decoded from a
		''' temporary stream with the same encoding.
		''' </summary>
		Private Function Read(Of TResult)(readAction As Func(Of BinaryReader, TResult), dataSize As Long) As TResult
			If _dataBlockIO Is Nothing Then
				Throw New InvalidOperationException("data block reader not set (use seek with initial offset)")
			End If

			' Throws before any bytes are consumed if the value would run past the last block's
			' end.
			ValidateCanReadOrWriteDataSize(dataSize)

			Dim result As TResult = Nothing

			If _dataBlockIO.RemainingDataSize >= dataSize Then
				result = _dataBlockIO.Read(readAction)
			Else
				Dim data As Byte() = DoReadBytes(dataSize)

				Using memoryStream As New MemoryStream(data)
					Using reader As New BinaryReader(memoryStream, UPK.Utils.UConstants.BinaryReaderEncoding, False)
						result = readAction.Invoke(reader)
					End Using
				End Using
			End If

			Return result
		End Function

		''' <summary>
		''' Drains what is left of the current block, then repeatedly loads the block at the current
		''' position and takes as much as it holds until the count is met: 10 bytes with 3 left
		''' reads 3 here, then 7 from the next block if it holds at least 7.
		''' </summary>
		Private Function DoReadBytes(dataSize As Long) As Byte()
			If _dataBlockIO Is Nothing Then
				Throw New InvalidOperationException("data block reader not set (use seek with initial offset)")
			End If

			ValidateCanReadOrWriteDataSize(dataSize)

			Dim result As Byte()

			If _dataBlockIO.RemainingDataSize >= dataSize Then
				result = _dataBlockIO.ReadBytes(dataSize)
			Else
				Dim remainingSize As Integer = dataSize
				Dim data As Byte() = {}

				If _dataBlockIO.RemainingDataSize > 0 Then
					Dim currReadSize As Integer = _dataBlockIO.RemainingDataSize

					remainingSize -= currReadSize
					data = _dataBlockIO.ReadBytes(currReadSize)
				End If

				Do Until remainingSize <= 0
					' After a block is drained its Position is one past its end offset, which lies
					' outside its range, so LoadDataBlock switches to the block containing that
					' offset.
					LoadDataBlock(_dataBlockIO.Position)

					Dim currReadSize As Integer = Math.Min(remainingSize, CInt(_dataBlockIO.RemainingDataSize))

					remainingSize -= currReadSize

					Dim currData As Byte() = _dataBlockIO.ReadBytes(currReadSize)
					data = data.Concat(currData).ToArray()
				Loop

				result = data
			End If

			Return result
		End Function
	End Class
End Namespace
