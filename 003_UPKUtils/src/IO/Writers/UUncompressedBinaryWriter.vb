' Writes typed values directly into one uncompressed stream in the chosen byte order. When built
' from a byte array, it owns a fixed-size MemoryStream and maps absolute offsets onto it through a
' position shift. When built from a caller's stream, it uses no shift and takes the data range as
' given. Position and Seek with Begin both apply the shift, so callers work in absolute offsets
' throughout.
Imports System.IO

Namespace IO.Writers
Public Class UUncompressedBinaryWriter
    Implements IUBinaryWriter
    Private ReadOnly _endianness As Endianness
    ''' <summary>
    ''' Absolute offset of the first byte of the wrapped buffer; it stays 0 for the stream
    ''' constructor.
    ''' </summary>
    Private ReadOnly _positionShift As Long = 0
    Private _stream As Stream
    Private _writer As System.IO.BinaryWriter
    Private ReadOnly _dataRange As IDataRange

    Public Sub New(data() As Byte, positionShift As Long, endianness As Endianness)
        If data Is Nothing Then Throw New ArgumentNullException("data")

        ' The array is wrapped, not copied, so writes land directly in the caller's array. Because
        ' such a MemoryStream cannot grow, writing past data.Length throws NotSupportedException.
        _stream = New MemoryStream(data)
        _endianness = endianness
        _writer = New System.IO.BinaryWriter(_stream, UConstants.BinaryWriterEncoding, False)
        ' The range starts at positionShift and covers data.Length bytes, e.g. a shift of 1000
        ' with 64 bytes.
        _dataRange = UPK.Utils.IO.DataRange.FromSize(positionShift, data.Length)
        _positionShift = positionShift
    End Sub
    Public Sub New(stream As Stream, dataRange As IDataRange, endianness As Endianness)
        If stream Is Nothing Then Throw New ArgumentNullException("stream")
        If dataRange Is Nothing Then Throw New ArgumentNullException("dataRange")

        ' With leaveOpen set to False, disposing this writer also closes the caller's stream; on
        ' this path _stream stays Nothing.
        _writer = New System.IO.BinaryWriter(stream, UConstants.BinaryWriterEncoding, False)
        _endianness = endianness
        _dataRange = dataRange
    End Sub
    Public ReadOnly Property DataRange As IDataRange Implements IUBinaryWriter.DataRange
        Get
            Return _dataRange
        End Get
    End Property

    Public ReadOnly Property Position As Long Implements IUBinaryWriter.Position
        Get
            ' Stream offset plus shift, e.g. a shift of 1000 with 16 bytes written reports 1016.
            Return _writer.BaseStream.Position + _positionShift
        End Get
    End Property

    Public ReadOnly Property IsCompressed As Boolean Implements IUBinaryWriter.IsCompressed
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property Endianness As Endianness Implements IUBinaryWriter.Endianness
        Get
            Return _endianness
        End Get
    End Property

    Public Overridable Sub Seek(offset As Long, origin As SeekOrigin) Implements IUBinaryWriter.Seek
        If origin = SeekOrigin.Begin Then
            ' Begin takes an absolute offset and removes the shift, so Seek(1010, Begin) with a
            ' shift of 1000 moves the stream to 10. Current is relative and needs no adjustment,
            ' and End is rejected.
            _writer.BaseStream.Seek(offset - _positionShift, origin)
        ElseIf origin = SeekOrigin.Current Then
            _writer.BaseStream.Seek(offset, origin)
        Else
            Throw New NotSupportedException($"SeekOrigin {origin} not supported")
        End If
    End Sub
    Public Sub WriteByte(value As Byte) Implements IUBinaryWriter.WriteByte
        _writer.Write(value)
    End Sub

    Public Sub WriteBytes(value() As Byte) Implements IUBinaryWriter.WriteBytes
        _writer.Write(value)
    End Sub
    Public Sub WriteNullBytes(count As Long) Implements IUBinaryWriter.WriteNullBytes
        Dim buffer = ByteArrays.Create(count)
        WriteBytes(buffer)
    End Sub
    Public Sub WriteInt16(value As Short) Implements IUBinaryWriter.WriteInt16
        If _endianness = Endianness.LittleEndian Then
            _writer.Write(value)
        Else
            ' Here and in the other fixed-width writers, reversing the BitConverter bytes gives
            ' big-endian output on a little-endian host, e.g. Int16 0x0102 becomes 01 02.
            _writer.Write(BitConverter.GetBytes(value).Reverse().ToArray())
        End If
    End Sub

    Public Sub WriteInt32(value As Integer) Implements IUBinaryWriter.WriteInt32
        If _endianness = Endianness.LittleEndian Then
            _writer.Write(value)
        Else
            _writer.Write(BitConverter.GetBytes(value).Reverse().ToArray())
        End If
    End Sub
    Public Sub WriteInt32(value As Long) Implements IUBinaryWriter.WriteInt32
        If _endianness = Endianness.LittleEndian Then
            ' CInt narrows the value to 32 bits; under VB's default overflow checking, values
            ' outside the Integer range throw instead of wrapping.
            _writer.Write(CInt(value))
        Else
            _writer.Write(BitConverter.GetBytes(CInt(value)).Reverse().ToArray())
        End If
    End Sub
    Public Sub WriteInt64(value As Long) Implements IUBinaryWriter.WriteInt64
        If _endianness = Endianness.LittleEndian Then
            _writer.Write(value)
        Else
            _writer.Write(BitConverter.GetBytes(value).Reverse().ToArray())
        End If
    End Sub

    Public Sub WriteUInt16(value As UShort) Implements IUBinaryWriter.WriteUInt16
        If _endianness = Endianness.LittleEndian Then
            _writer.Write(value)
        Else
            _writer.Write(BitConverter.GetBytes(value).Reverse().ToArray())
        End If
    End Sub
    Public Sub WriteUInt32(value As UInteger) Implements IUBinaryWriter.WriteUInt32
        If _endianness = Endianness.LittleEndian Then
            _writer.Write(value)
        Else
            _writer.Write(BitConverter.GetBytes(value).Reverse().ToArray())
        End If
    End Sub
    Public Sub WriteUInt32(value As Long) Implements IUBinaryWriter.WriteUInt32
        If _endianness = Endianness.LittleEndian Then
            ' CUInt rejects negative or oversized values in the same way, so -1 throws instead of
            ' becoming FFFFFFFF.
            _writer.Write(CUInt(value))
        Else
            _writer.Write(BitConverter.GetBytes(CUInt(value)).Reverse().ToArray())
        End If
    End Sub
    Public Sub WriteUInt64(value As ULong) Implements IUBinaryWriter.WriteUInt64
        If _endianness = Endianness.LittleEndian Then
            _writer.Write(value)
        Else
            _writer.Write(BitConverter.GetBytes(value).Reverse().ToArray())
        End If
    End Sub

    Public Sub WriteSingle(value As Single) Implements IUBinaryWriter.WriteSingle
        If _endianness = Endianness.LittleEndian Then
            _writer.Write(value)
        Else
            _writer.Write(BitConverter.GetBytes(value).Reverse().ToArray())
        End If
    End Sub
    Public Sub WriteDouble(value As Double) Implements IUBinaryWriter.WriteDouble
        If _endianness = Endianness.LittleEndian Then
            _writer.Write(value)
        Else
            _writer.Write(BitConverter.GetBytes(value).Reverse().ToArray())
        End If
    End Sub

#Region "IDisposable Support"
    Private disposedValue As Boolean ' Pour détecter les appels redondants

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ' Closing the writer also closes its base stream, because the writer was created
                ' with leaveOpen set to False. For the array constructor, _stream is then closed a
                ' second time, which MemoryStream tolerates.
                _writer.Close()
                _writer.Dispose()
                _writer = Nothing

                _stream?.Close()
                _stream?.Dispose()
                _stream = Nothing
            End If
        End If
        ' This flag is set even when disposing is False, so a later Dispose(True) does nothing.
        Me.disposedValue = True
    End Sub

    ' Ce code a été ajouté par Visual Basic pour permettre l'implémentation correcte du modèle Dispose.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Ne modifiez pas ce code. Placez le code de nettoyage dans Dispose(disposing As Boolean).
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
End Namespace
