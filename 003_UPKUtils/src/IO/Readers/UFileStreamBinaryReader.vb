' Reads little-endian primitive values from a file opened for reading, exposing the whole file as
' its data range and reporting itself as uncompressed. Every read and seek goes through one
' BinaryReader over the FileStream. Position therefore advances by the size of each value read,
' and Seek moves the same stream the reads use. Dispose closes the reader and the stream and
' clears both fields, after which reads fail with a null reference.
Namespace IO.Readers

    Public Class UFileStreamBinaryReader
        Implements IUFileStreamReader

#Region "Fields"

        Private _reader As System.IO.BinaryReader
        Private _filestream As System.IO.FileStream
        ''' <summary>
        ''' Spans offset 0 to the file length captured at construction; it does not follow later
        ''' growth of the file.
        ''' </summary>
        Private ReadOnly _dataRange As IDataRange

#End Region

#Region "Constructors"

        Public Sub New(fileInfo As System.IO.FileInfo)
            If (fileInfo Is Nothing) Then
                Throw New ArgumentNullException("fileInfo")
            End If
            ' FileShare.Read lets other handles read the file while it is open but not write to
            ' it.
            _filestream = New System.IO.FileStream(fileInfo.FullName, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.Read)
            ' leaveOpen False makes closing the reader close the stream too. The encoding affects
            ' only character reads, and none are offered by this class.
            _reader = New System.IO.BinaryReader(_filestream, UConstants.BinaryReaderEncoding, leaveOpen:=False)
            _dataRange = UPK.Utils.IO.DataRange.FromSize(0, fileInfo.Length)
        End Sub

#End Region

#Region "Public Properties"

        Public ReadOnly Property IsCompressed As Boolean Implements IUFileStreamReader.IsCompressed
            Get
                Return False
            End Get
        End Property


        Public ReadOnly Property DataRange() As IDataRange Implements IUFileStreamReader.DataRange
            Get
                Return _dataRange
            End Get
        End Property

        Public ReadOnly Property Position As Long Implements IUFileStreamReader.Position
            Get
                Return _reader.BaseStream.Position
            End Get
        End Property

        Public ReadOnly Property Endianness As Endianness Implements IUFileStreamReader.Endianness
            Get
                ' BinaryReader decodes multi-byte values as little-endian on any platform, which
                ' is why this is fixed.
                Return Endianness.LittleEndian
            End Get
        End Property

#End Region

#Region "Interface Implementation"

        ''' <summary>
        ''' Moves the stream the reader wraps, so the next read starts at the new position.
        ''' </summary>
        Public Sub Seek(offset As Long, origin As System.IO.SeekOrigin) Implements IUFileStreamReader.Seek
            _reader.BaseStream.Seek(offset, origin)
        End Sub

        Public Function ReadBytes(count As Long) As Byte() Implements IUFileStreamReader.ReadBytes
            ' CInt throws OverflowException for counts above Integer.MaxValue. Near the end of the
            ' file, fewer bytes than requested are returned instead of an exception.
            Return _reader.ReadBytes(CInt(count))
        End Function

        Public Function ReadByte() As Byte Implements IUFileStreamReader.ReadByte
            ' Throws EndOfStreamException when no byte remains, as do the other fixed-size reads
            ' below.
            Return _reader.ReadByte()
        End Function

        Public Function ReadInt16() As Short Implements IUFileStreamReader.ReadInt16
            Return _reader.ReadInt16()
        End Function

        Public Function ReadInt32(Optional dataType As IODataType = IODataType.Any) As Integer Implements IUFileStreamReader.ReadInt32
            Return _reader.ReadInt32()
        End Function

        Public Function ReadInt64(Optional dataType As IODataType = IODataType.Any) As Long Implements IUFileStreamReader.ReadInt64
            Return _reader.ReadInt64()
        End Function

        Public Function ReadUInt16() As UShort Implements IUFileStreamReader.ReadUInt16
            Return _reader.ReadUInt16()
        End Function

        Public Function ReadUInt32(Optional dataType As IODataType = IODataType.Any) As UInteger Implements IUFileStreamReader.ReadUInt32
            Return _reader.ReadUInt32()
        End Function

        Public Function ReadUInt64() As ULong Implements IUFileStreamReader.ReadUInt64
            Return _reader.ReadUInt64()
        End Function

        Public Function ReadSingle() As Single Implements IUFileStreamReader.ReadSingle
            Return _reader.ReadSingle()
        End Function

        Public Function ReadDouble() As Double Implements IUFileStreamReader.ReadDouble
            Return _reader.ReadDouble()
        End Function

#End Region

#Region "Dispose Handler"

        ''' <summary>
        ''' Set after the first disposal so that repeated Dispose calls do nothing.
        ''' </summary>
        Private disposedValue As Boolean

        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                    ' dispose managed state (managed objects)
                    _reader?.Close()
                    ' The null-conditional calls tolerate the fields already being Nothing.
                    _reader?.Dispose()
                    _reader = Nothing

                    _filestream?.Close()
                    _filestream?.Dispose()
                    _filestream = Nothing
                End If

                Me.disposedValue = True
            End If
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code. Put cleanup code in 'Dispose(disposing As Boolean)' method
            Dispose(disposing:=True)
            ' Tells the runtime not to run a finalizer for this instance once it is disposed.
            GC.SuppressFinalize(Me)
        End Sub

#End Region

    End Class
End Namespace
