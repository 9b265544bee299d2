' Writes typed values into a sequence of data blocks and splits any value that does not fit in the
' current block across the following ones. UDataBlockBinaryWriter handles byte order and block
' spanning, and it creates a DataBlockWriter for each block. That writer wraps the block's write
' buffer in a BinaryWriter only when first needed and flags the block dirty after every write. A
' seek made before the first write is stored and applied once the buffer is opened, so seeks and
' writes can come in either order.
Imports System.IO

Namespace IO.Writers
Public Class DataBlockWriter
    Inherits DataBlockIOBase
    Implements IDataBlockWriter

    Private _memoryStream As Stream
    Private _writer As BinaryWriter
    ''' <summary>
    ''' Offset inside the block's buffer, kept apart from the stream so that seeks made before
    ''' CreateWriter runs are not lost.
    ''' </summary>
    Private _baseStreamPosition As Long
    Public Overrides ReadOnly Property Position As Long
        Get
            ' Absolute position is the in-block offset plus the block's start offset, e.g. a start
            ' of 4096 with 10 bytes written gives 4106.
            Return _baseStreamPosition + _startOffset
        End Get
    End Property
    Public Sub New(dataBlock As UPK.Utils.Data.Blocks.IDataBlock)
        MyBase.New(dataBlock)
    End Sub
    Public Sub Write(data() As Byte) Implements IDataBlockWriter.Write
        CreateWriter()
        _writer.Write(data)
        ' Re-reading the stream position after each write keeps Position, and any later lazy
        ' re-seek, in step with what was written.
        _baseStreamPosition = _writer.BaseStream.Position
        ' Marks the block as modified; both Write overloads do this, even when the array is empty.
        _dataBlock.IsDirty = True
    End Sub
    Public Sub Write(writeaction As Action(Of BinaryWriter)) Implements IDataBlockWriter.Write
        CreateWriter()
        writeaction.Invoke(_writer)
        _baseStreamPosition = _writer.BaseStream.Position
        _dataBlock.IsDirty = True
    End Sub
    Protected Overrides Sub BaseStreamSeek(offset As Long)
        _baseStreamPosition = offset
        ' If no writer exists yet, only the offset is stored, and CreateWriter applies it later.
        If _writer IsNot Nothing Then
            _writer.BaseStream.Seek(offset, SeekOrigin.Begin)
        End If
    End Sub
    Protected Overrides Sub OnDispose()
        _memoryStream?.Close()
        _memoryStream?.Dispose()
        _memoryStream = Nothing

        _writer?.Close()
        _writer?.Dispose()
        _writer = Nothing
        MyBase.OnDispose()
    End Sub
    Private Sub CreateWriter()
        If _memoryStream Is Nothing OrElse _writer Is Nothing Then
            ' A MemoryStream built over an existing array cannot grow, so writing past the end of
            ' the block's data throws NotSupportedException; the unified writer below keeps each
            ' write within RemainingDataSize.
            _memoryStream = New MemoryStream(_dataBlock.GetWriteData())
            _writer = New BinaryWriter(_memoryStream, UConstants.BinaryWriterEncoding, False)
            ' Applies any offset that BaseStreamSeek set before the buffer existed.
            _writer.BaseStream.Seek(_baseStreamPosition, SeekOrigin.Begin)
        End If
    End Sub
End Class
Public Class UDataBlockBinaryWriter
    Inherits UDataBlockBinaryIOBase(Of IDataBlockWriter)
    Implements IUBinaryWriter

    Sub New(dataBlocks As IEnumerable(Of Data.Blocks.IDataBlock), endianness As Endianness)
        MyBase.New(dataBlocks, endianness)
    End Sub
    Public Sub WriteByte(value As Byte) Implements IUBinaryWriter.WriteByte
        Write(Sub(x) x.Write(value), 1)
    End Sub

    Public Sub WriteBytes(value() As Byte) Implements IUBinaryWriter.WriteBytes
        DoWriteBytes(value)
    End Sub
    Public Sub WriteNullBytes(count As Long) Implements IUBinaryWriter.WriteNullBytes
        Dim buffer = ByteArrays.Create(count)
        WriteBytes(buffer)
    End Sub
    Public Sub WriteInt16(value As Short) Implements IUBinaryWriter.WriteInt16
        If _endianness = Endianness.LittleEndian Then
            Write(Sub(x) x.Write(value), 2)
        Else
            ' Reversing the BitConverter bytes puts the most significant byte first on a
            ' little-endian host, e.g. 0x0102 is written as 01 02. These paths go through
            ' DoWriteBytes, so they can also span blocks.
            DoWriteBytes(BitConverter.GetBytes(value).Reverse().ToArray())
        End If
    End Sub
    Public Sub WriteInt32(value As Integer) Implements IUBinaryWriter.WriteInt32
        If _endianness = Endianness.LittleEndian Then
            Write(Sub(x) x.Write(value), 4)
        Else
            DoWriteBytes(BitConverter.GetBytes(value).Reverse().ToArray())
        End If
    End Sub
    Public Sub WriteInt32(value As Long) Implements IUBinaryWriter.WriteInt32
        If _endianness = Endianness.LittleEndian Then
            ' CInt narrows the value to 32 bits; under VB's default overflow checking, a value
            ' outside the Integer range throws instead of being truncated.
            Write(Sub(x) x.Write(CInt(value)), 4)
        Else
            DoWriteBytes(BitConverter.GetBytes(CInt(value)).Reverse().ToArray())
        End If
    End Sub
    Public Sub WriteInt64(value As Long) Implements IUBinaryWriter.WriteInt64
        If _endianness = Endianness.LittleEndian Then
            Write(Sub(x) x.Write(value), 8)
        Else
            DoWriteBytes(BitConverter.GetBytes(value).Reverse().ToArray())
        End If
    End Sub
    Public Sub WriteUInt16(value As UShort) Implements IUBinaryWriter.WriteUInt16
        If _endianness = Endianness.LittleEndian Then
            Write(Sub(x) x.Write(value), 2)
        Else
            DoWriteBytes(BitConverter.GetBytes(value).Reverse().ToArray())
        End If
    End Sub
    Public Sub WriteUInt32(value As Long) Implements IUBinaryWriter.WriteUInt32
        If _endianness = Endianness.LittleEndian Then
            Write(Sub(x) x.Write(CUInt(value)), 4)
        Else
            DoWriteBytes(BitConverter.GetBytes(CUInt(value)).Reverse().ToArray())
        End If
    End Sub
    Public Sub WriteUInt32(value As UInteger) Implements IUBinaryWriter.WriteUInt32
        If _endianness = Endianness.LittleEndian Then
            Write(Sub(x) x.Write(value), 4)
        Else
            DoWriteBytes(BitConverter.GetBytes(value).Reverse().ToArray())
        End If
    End Sub
    Public Sub WriteUInt64(value As ULong) Implements IUBinaryWriter.WriteUInt64
        If _endianness = Endianness.LittleEndian Then
            Write(Sub(x) x.Write(value), 8)
        Else
            DoWriteBytes(BitConverter.GetBytes(value).Reverse().ToArray())
        End If
    End Sub
    Public Sub WriteSingle(value As Single) Implements IUBinaryWriter.WriteSingle
        If _endianness = Endianness.LittleEndian Then
            Write(Sub(x) x.Write(value), 4)
        Else
            DoWriteBytes(BitConverter.GetBytes(value).Reverse().ToArray())
        End If
    End Sub
    Public Sub WriteDouble(value As Double) Implements IUBinaryWriter.WriteDouble
        If _endianness = Endianness.LittleEndian Then
            Write(Sub(x) x.Write(value), 8)
        Else
            DoWriteBytes(BitConverter.GetBytes(value).Reverse().ToArray())
        End If
    End Sub

    Protected Overrides Function CreateDataBlockIO(dataBlock As Data.Blocks.IDataBlock) As IDataBlockWriter
        Return New DataBlockWriter(dataBlock)
    End Function
    ''' <summary>
    ''' A value that fits is written straight into the current block's writer. Otherwise it is
    ''' serialized into a buffer of exactly dataSize bytes and passed to DoWriteBytes, which spreads
    ''' it over blocks. For example, an Int32 with 1 byte left puts 1 byte here and 3 bytes in the
    ''' next block.
    ''' </summary>
    Private Sub Write(writeaction As Action(Of BinaryWriter), dataSize As Integer)
        If _dataBlockIO Is Nothing Then Throw New InvalidOperationException("data block writer not set (use seek with initial offset)")

        ValidateCanReadOrWriteDataSize(dataSize)

        If _dataBlockIO.RemainingDataSize >= dataSize Then
            _dataBlockIO.Write(writeaction)
        Else
            Dim data As Byte()
            data = ByteArrays.Create(dataSize)
            Using stream As New MemoryStream(data)
                Using writer As New BinaryWriter(stream, UConstants.BinaryWriterEncoding, False)
                    writeaction.Invoke(writer)
                End Using
            End Using
            DoWriteBytes(data)
        End If
    End Sub
    Private Sub DoWriteBytes(data() As Byte)
        If _dataBlockIO Is Nothing Then Throw New InvalidOperationException("data block writer not set (use seek with initial offset)")

        Dim dataSize = data.Count
        ValidateCanReadOrWriteDataSize(dataSize)

        If _dataBlockIO.RemainingDataSize >= dataSize Then
            _dataBlockIO.Write(data)
            Return
        End If

        ' Fills whatever is left of the current block first, e.g. 10 bytes with 3 remaining writes
        ' 3 bytes and keeps 7.
        If _dataBlockIO.RemainingDataSize > 0 Then
            Dim chunkSize = CInt(_dataBlockIO.RemainingDataSize)
            Dim chunk = data.Take(chunkSize).ToArray()
            data = data.Skip(chunkSize).ToArray()
            _dataBlockIO.Write(chunk)
        End If

        Do While data.Length > 0
            Dim blockPos = _dataBlockIO.Position
            ' Each pass switches to the block at the current absolute position and writes as much
            ' as that block holds. With 7 bytes left and 5 free, one pass writes 5 bytes and the
            ' next writes the last 2.
            LoadDataBlock(_dataBlockIO.Position)
            Dim chunkSize = CInt(Math.Min(data.Length, _dataBlockIO.RemainingDataSize))
            Dim chunk = data.Take(chunkSize).ToArray()
            data = data.Skip(chunkSize).ToArray()
            _dataBlockIO.Write(chunk)
        Loop
    End Sub
End Class
End Namespace
