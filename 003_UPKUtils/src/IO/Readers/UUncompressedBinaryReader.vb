' Reads primitive values from a file or byte array whose contents are placed into a larger offset
' space by a fixed shift. Callers work in shifted offsets: Seek from Begin subtracts the shift,
' Position adds it back, and DataRange starts at the shift and spans the source length. Values are
' read directly when endianness is Little and as reversed raw bytes otherwise. The reader owns its
' stream and closes both reader and stream on Dispose.
Imports System.IO
Imports UPK.Utils.PackageProfiles

Namespace IO.Readers
	Public Class UUncompressedBinaryReader
		Implements IUFileStreamReader

		''' <summary>
		''' Offset of the source's first byte in the shared space: with a shift of 1000, local byte
		''' 0 reports Position 1000.
		''' </summary>
		Private ReadOnly _positionShift As Long = 0
		Private ReadOnly _endianness As Endianness
		Private _reader As BinaryReader
		Private _stream As Stream
		Private ReadOnly _dataRange As IDataRange

		Public Sub New(fileInfo As FileInfo, positionShift As Long, endianness As Endianness)
			If fileInfo Is Nothing Then
				Throw New ArgumentNullException(NameOf(fileInfo))
			End If

			' Opened for reading with FileShare.Read, so others may read but not write the file
			' while it stays open until Dispose.
			_stream = New FileStream(fileInfo.FullName, FileMode.Open, FileAccess.Read, FileShare.Read)
			' With leaveOpen set to False, closing the BinaryReader also closes the underlying
			' stream.
			_reader = New BinaryReader(_stream, UPK.Utils.UConstants.BinaryReaderEncoding, False)
			' The range begins at the shift and covers as many bytes as the file holds.
			_dataRange = UPK.Utils.IO.DataRange.FromSize(positionShift, fileInfo.Length)
			_positionShift = positionShift
			_endianness = endianness
		End Sub

		Public Sub New(data As Byte(), positionShift As Long, endianness As Endianness)
			If data Is Nothing Then
				Throw New ArgumentNullException(NameOf(data))
			End If

			' The MemoryStream wraps the caller's array, so reads see that array's bytes.
			_stream = New MemoryStream(data)
			_reader = New BinaryReader(_stream, UPK.Utils.UConstants.BinaryReaderEncoding, False)
			_dataRange = UPK.Utils.IO.DataRange.FromSize(positionShift, data.Length)
			_positionShift = positionShift
			_endianness = endianness
		End Sub

		Public ReadOnly Property IsCompressed As Boolean Implements IUBinaryIO.IsCompressed
			Get
				Return False
			End Get
		End Property

		Public ReadOnly Property DataRange As UPK.Utils.IO.IDataRange Implements IUBinaryIO.DataRange
			Get
				Return _dataRange
			End Get
		End Property

		Public ReadOnly Property Position() As Long Implements IUBinaryIO.Position
			Get
				Return _reader.BaseStream.Position + _positionShift
			End Get
		End Property

		Public ReadOnly Property Endianness As Endianness Implements IUBinaryIO.Endianness
			Get
				Return _endianness
			End Get
		End Property

		Public Sub Seek(offset As Long, origin As SeekOrigin) Implements IUBinaryIO.Seek
			If origin = SeekOrigin.Begin Then
				' Shifted offsets become local ones: with shift 1000, Seek(1010, Begin) lands on
				' local byte 10.
				_reader.BaseStream.Seek(offset - _positionShift, origin)
			ElseIf origin = SeekOrigin.Current Then
				' A relative move needs no translation because the shift cancels out.
				_reader.BaseStream.Seek(offset, origin)
			Else
				' Seeking from End is rejected with NotSupportedException.
				Throw New NotSupportedException($"SeekOrigin {origin} not supported")
			End If
		End Sub

		Function ReadBytes(count As Long) As Byte() Implements IUBinaryReader.ReadBytes
			' At the end of the source BinaryReader returns fewer bytes than requested instead of
			' throwing.
			Return _reader.ReadBytes(count)
		End Function

		Public Function ReadByte() As Byte Implements IUBinaryReader.ReadByte
			Return _reader.ReadByte()
		End Function

		Public Function ReadInt16() As Short Implements IUBinaryReader.ReadInt16
			If _endianness = Endianness.Little Then
				Return _reader.ReadInt16()
			Else
				' Bytes are reversed before conversion; near the end of the source a short array
				' here makes BitConverter throw instead of the EndOfStreamException the direct
				' path raises.
				Return BitConverter.ToInt16(_reader.ReadBytes(2).Reverse().ToArray())
			End If
		End Function

		Public Function ReadInt32(Optional dataType As IODataType = IODataType.Any) As Integer Implements IUBinaryReader.ReadInt32
			If _endianness = Endianness.Little Then
				Return _reader.ReadInt32()
			Else
				Return BitConverter.ToInt32(_reader.ReadBytes(4).Reverse().ToArray())
			End If
		End Function

		Public Function ReadInt64(Optional dataType As IODataType = IODataType.Any) As Long Implements IUBinaryReader.ReadInt64
			If _endianness = Endianness.Little Then
				Return _reader.ReadInt64()
			Else
				Return BitConverter.ToInt64(_reader.ReadBytes(8).Reverse().ToArray())
			End If
		End Function

		Public Function ReadUInt16() As UShort Implements IUBinaryReader.ReadUInt16
			If _endianness = Endianness.Little Then
				Return _reader.ReadUInt16()
			Else
				Return BitConverter.ToUInt16(_reader.ReadBytes(2).Reverse().ToArray())
			End If
		End Function

		Public Function ReadUInt32(Optional dataType As IODataType = IODataType.Any) As UInteger Implements IUBinaryReader.ReadUInt32
			If _endianness = Endianness.Little Then
				Return _reader.ReadUInt32()
			Else
				Return BitConverter.ToUInt32(_reader.ReadBytes(4).Reverse().ToArray())
			End If
		End Function

		Public Function ReadUInt64() As ULong Implements IUBinaryReader.ReadUInt64
			If _endianness = Endianness.Little Then
				Return _reader.ReadUInt64()
			Else
				Return BitConverter.ToUInt64(_reader.ReadBytes(8).Reverse().ToArray())
			End If
		End Function

		Public Function ReadSingle() As Single Implements IUBinaryReader.ReadSingle
			If _endianness = Endianness.Little Then
				Return _reader.ReadSingle()
			Else
				Return BitConverter.ToSingle(_reader.ReadBytes(4).Reverse().ToArray())
			End If
		End Function

		Public Function ReadDouble() As Double Implements IUBinaryReader.ReadDouble
			If _endianness = Endianness.Little Then
				Return _reader.ReadDouble()
			Else
				Return BitConverter.ToDouble(_reader.ReadBytes(8).Reverse().ToArray())
			End If
		End Function

		Private disposedValue As Boolean

		Protected Overridable Sub Dispose(disposing As Boolean)
			' A second Dispose does nothing; the reader is closed before the stream and both
			' fields are cleared.
			If Not Me.disposedValue Then
				If disposing Then
					_reader?.Close()
					_reader?.Dispose()
					_reader = Nothing

					_stream?.Close()
					_stream?.Dispose()
					_stream = Nothing
				End If

				Me.disposedValue = True
			End If
		End Sub

		Public Sub Dispose() Implements IDisposable.Dispose
			Dispose(disposing:=True)
			GC.SuppressFinalize(Me)
		End Sub
	End Class
End Namespace
