' Shared base for reading or writing across data blocks addressed by uncompressed offsets, with a
' single active per-block IO object at any time. Seek and derived classes call LoadDataBlock,
' which swaps in the block containing the target offset and disposes the previous one. Position
' and DataRange come from the active block, so they need a prior Seek. Size checks compare against
' the highest block end offset, recomputed before failing because the block enumerable is queried
' again each time.
Imports System.IO
Imports UPK.Utils.Data.Blocks

Namespace IO
	Public MustInherit Class UDataBlockBinaryIOBase(Of TDataBlockIO As IDataBlockIO)
		Implements IUBinaryIO

		Protected ReadOnly _dataBlocks As IEnumerable(Of IDataBlock)
		Protected ReadOnly _endianness As Endianness
		''' <summary>
		''' Lowest uncompressed start offset, used as the base for relative seeks made before any
		''' block is loaded.
		''' </summary>
		Private ReadOnly _firstUncompOffset As Long
		''' <summary>
		''' Highest uncompressed end offset of all blocks, the limit for reads and writes.
		''' </summary>
		Private _lastUncompOffset As Long
		Protected _dataBlockIO As TDataBlockIO

		Protected MustOverride Function CreateDataBlockIO(dataBlock As IDataBlock) As TDataBlockIO

		Public Sub New(dataBlocks As IEnumerable(Of IDataBlock), endianness As Endianness)
			If dataBlocks Is Nothing Then
				Throw New ArgumentNullException(NameOf(dataBlocks))
			End If

			_dataBlocks = dataBlocks
			_endianness = endianness

			DataBlockValidator.ValidateDataBlocks(dataBlocks)

			' Min throws on an empty sequence, so this needs at least one block.
			_firstUncompOffset = dataBlocks.Min(Function(x) x.UncompressedDataRange.Offset)
			UpdateLastCompOffset()
		End Sub

		Public ReadOnly Property Position() As Long Implements IUBinaryIO.Position
			Get
				' Delegates to the active block, so a Seek must have loaded one first.
				Return _dataBlockIO.Position
			End Get
		End Property

		Public ReadOnly Property IsCompressed As Boolean Implements IUBinaryIO.IsCompressed
			Get
				Return True
			End Get
		End Property

		Public ReadOnly Property DataRange As IDataRange Implements IUBinaryIO.DataRange
			Get
				Return _dataBlockIO.DataRange
			End Get
		End Property

		Public ReadOnly Property Endianness As Endianness Implements IUBinaryIO.Endianness
			Get
				Return _endianness
			End Get
		End Property

		Public Sub Seek(offset As Long, origin As SeekOrigin) Implements IUBinaryIO.Seek
			If origin = SeekOrigin.Begin Then
				LoadDataBlock(offset)
				_dataBlockIO.Seek(offset, SeekOrigin.Begin)
			ElseIf origin = SeekOrigin.Current Then
				Dim newOffset As Long = offset

				If _dataBlockIO Is Nothing Then
					' A relative seek before any block is loaded counts from the first block's
					' start: Seek(16, Current) targets _firstUncompOffset + 16.
					newOffset += _firstUncompOffset
				Else
					newOffset += _dataBlockIO.Position
				End If

				LoadDataBlock(newOffset)
				_dataBlockIO.Seek(newOffset, SeekOrigin.Begin)
			Else
				Throw New InvalidOperationException($"{Me.GetType().Name}: Seek origin {origin} not supported")
			End If
		End Sub

		Protected Sub LoadDataBlock(offset As Long)
			' The active block is kept when it already contains the offset, so its data is not
			' loaded again.
			If _dataBlockIO Is Nothing OrElse Not _dataBlockIO.DataRange.Contains(offset) Then
				_dataBlockIO?.Dispose()
				_dataBlockIO = Nothing

				' Clamping to the highest end offset makes an offset past every block select the
				' last block: offset 5000 with a final end of 4095 loads the block containing
				' 4095.
				Dim newUncompOffset As Long = Math.Min(offset, _dataBlocks.Max(Function(x) x.UncompressedDataRange.EndOffset))
				Dim dataBlock As IDataBlock = _dataBlocks.FirstOrDefault(Function(x) x.UncompressedDataRange.Contains(newUncompOffset))

				If dataBlock Is Nothing Then
					' Reached for offsets below every block or in a gap between blocks.
					Throw New IndexOutOfRangeException($"Offset {offset} is outside of data blocks range")
				End If

				_dataBlockIO = CreateDataBlockIO(dataBlock)
			End If
		End Sub

		Protected Sub ValidateCanReadOrWriteDataSize(dataSize As Long)
			' Last byte the operation would touch: 4 bytes at position 100 end at 100 + 4 - 1 =
			' 103.
			Dim currentSize As Long = _dataBlockIO.Position + dataSize - 1

			If currentSize > _lastUncompOffset Then
				' Recomputed before throwing, since re-enumerating the blocks may report a larger
				' end than the cached value.
				UpdateLastCompOffset()

				If currentSize > _lastUncompOffset Then
					Throw New InvalidOperationException($"Cannot read or write {dataSize}B from offset {_dataBlockIO.Position}. Last package offset is {_lastUncompOffset}, Diff = {currentSize - _lastUncompOffset}")
				End If
			End If
		End Sub

		Private Sub UpdateLastCompOffset()
			_lastUncompOffset = _dataBlocks.Max(Function(x) x.UncompressedDataRange.EndOffset)
		End Sub

		Private disposedValue As Boolean

		Protected Overridable Sub Dispose(disposing As Boolean)
			If Not Me.disposedValue Then
				If disposing Then
					'dispose managed state (managed objects)
					_dataBlockIO?.Dispose()
					_dataBlockIO = Nothing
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
