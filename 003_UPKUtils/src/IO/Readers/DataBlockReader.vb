' Reads one data block through a BinaryReader over an in-memory copy of the block's read data,
' built lazily on first use. The block-local position is kept in a field, so a seek made before
' the reader exists is replayed when CreateReader builds it. Position adds the block's start
' offset, which turns local positions into offsets in the shared uncompressed space.
Imports System.IO
Imports UPK.Utils.Data.Blocks

Namespace IO.Readers
	Public Class DataBlockReader
		Inherits DataBlockIOBase
		Implements IDataBlockReader

		Private _memoryStream As Stream
		Private _reader As BinaryReader
		Private _baseStreamPosition As Long

		Sub New(dataBlock As IDataBlock)
			MyBase.New(dataBlock)
		End Sub

		Public Overrides ReadOnly Property Position As Long
			Get
				Return _baseStreamPosition + _startOffset
			End Get
		End Property

		Public Function ReadBytes(count As Integer) As Byte() Implements IDataBlockReader.ReadBytes
			CreateReader()

			Dim result As Byte() = _reader.ReadBytes(count)
			' Saving the stream position after each read keeps Position current and lets a
			' recreated reader resume at the same byte.
			_baseStreamPosition = _reader.BaseStream.Position
			Return result
		End Function

		Public Function Read(Of TResult)(readAction As Func(Of BinaryReader, TResult)) As TResult Implements IDataBlockReader.Read
			CreateReader()

			Dim result As TResult = readAction.Invoke(_reader)
			_baseStreamPosition = _reader.BaseStream.Position
			Return result
		End Function

		Protected Overrides Sub BaseStreamSeek(offset As Long)
			' Stored even when no reader exists yet; CreateReader seeks to it later.
			_baseStreamPosition = offset
			_reader?.BaseStream.Seek(offset, SeekOrigin.Begin)
		End Sub

		Protected Overrides Sub OnDispose()
			_memoryStream?.Close()
			_memoryStream?.Dispose()
			_memoryStream = Nothing

			_reader?.Close()
			_reader?.Dispose()
			_reader = Nothing

			MyBase.OnDispose()
		End Sub

		Private Sub CreateReader()
			' The new stream starts at zero, so it is moved to the saved position to honour
			' earlier seeks.
			If _memoryStream Is Nothing OrElse _reader Is Nothing Then
				_memoryStream = New MemoryStream(_dataBlock.GetReadData())
				_reader = New BinaryReader(_memoryStream, UPK.Utils.UConstants.BinaryReaderEncoding, False)

				_reader.BaseStream.Seek(_baseStreamPosition, SeekOrigin.Begin)
			End If
		End Sub
	End Class
End Namespace
