' Small replacement for lzo.net (LzoStream, LZO1X decompression), which no registry serves; members = only those the project calls.
' Read-only: the first Read decodes the whole LZO1X stream of the source (up to its end marker), and every Read
' then serves as many bytes as asked for (up to the decoded size) in one call.
Namespace lzo.net
    Public Class LzoStream
        Inherits System.IO.Stream

        Private ReadOnly _source As System.IO.Stream
        Private _decoded As Byte()
        Private _decodedLength As Integer
        Private _position As Integer

        Public Sub New(stream As System.IO.Stream, mode As System.IO.Compression.CompressionMode)
            If mode <> System.IO.Compression.CompressionMode.Decompress Then Throw New System.NotSupportedException("LzoStream only decompresses.")
            _source = stream
        End Sub

        Public Overrides Function Read(buffer As Byte(), offset As Integer, count As Integer) As Integer
            If _decoded Is Nothing Then Decode()
            Dim n = System.Math.Min(count, _decodedLength - _position)
            System.Array.Copy(_decoded, _position, buffer, offset, n)
            _position += n
            Return n
        End Function

        ''' <summary>LZO1X decoding of the whole source into _decoded.</summary>
        Private Sub Decode()
            Dim source As New System.IO.MemoryStream()
            _source.CopyTo(source)
            Dim src = source.GetBuffer()
            Dim srcLength = CInt(source.Length)
            _decoded = New Byte(System.Math.Max(256, srcLength * 4) - 1) {}
            Dim ip = 0
            Dim t As Integer
            Dim distance As Integer
            Dim length As Integer
            ' state: 0 after a long literal run (or at the start), 1-3 after a short one, 4 after a literal run of 4+.
            Dim state = 0

            If src(0) > 17 Then
                t = src(0) - 17
                ip = 1
                CopyLiterals(src, ip, t)
                state = If(t < 4, t, 4)
            End If
            Do
                t = src(ip) : ip += 1
                If t < 16 Then
                    If state = 0 Then
                        ' Literal run of t + 3 bytes (t = 0: extended length).
                        If t = 0 Then t = 15 + ReadExtension(src, ip)
                        CopyLiterals(src, ip, t + 3)
                        state = 4
                        Continue Do
                    ElseIf state = 4 Then
                        ' 3-byte match, distance 2049-3072, right after a literal run of 4 or more.
                        distance = 1 + &H800 + (t >> 2) + (CInt(src(ip)) << 2) : ip += 1
                        length = 3
                    Else
                        ' 2-byte match, distance 1-1024, right after a short literal run.
                        distance = 1 + (t >> 2) + (CInt(src(ip)) << 2) : ip += 1
                        length = 2
                    End If
                ElseIf t >= 64 Then
                    ' M2: length 3-8, distance 1-2048.
                    distance = 1 + ((t >> 2) And 7) + (CInt(src(ip)) << 3) : ip += 1
                    length = (t >> 5) + 1
                ElseIf t >= 32 Then
                    ' M3: length 3+, distance 1-16384.
                    length = t And 31
                    If length = 0 Then length = 31 + ReadExtension(src, ip)
                    length += 2
                    distance = 1 + ((src(ip) Or (CInt(src(ip + 1)) << 8)) >> 2) : ip += 2
                Else
                    ' M4: length 3+, distance 16385-49151; distance part 0 is the end marker.
                    length = t And 7
                    If length = 0 Then length = 7 + ReadExtension(src, ip)
                    length += 2
                    distance = ((t And 8) << 11) + ((src(ip) Or (CInt(src(ip + 1)) << 8)) >> 2) : ip += 2
                    If distance = 0 Then Exit Do
                    distance += &H4000
                End If
                CopyMatch(distance, length)
                ' The low two bits of the match's last-but-one byte give 0-3 literals that follow.
                state = src(ip - 2) And 3
                If state > 0 Then CopyLiterals(src, ip, state)
            Loop
        End Sub

        Private Shared Function ReadExtension(src As Byte(), ByRef ip As Integer) As Integer
            Dim extra = 0
            While src(ip) = 0
                extra += 255
                ip += 1
            End While
            extra += src(ip)
            ip += 1
            Return extra
        End Function

        Private Sub EnsureRoom(count As Integer)
            If _decodedLength + count > _decoded.Length Then
                System.Array.Resize(_decoded, System.Math.Max(_decoded.Length * 2, _decodedLength + count))
            End If
        End Sub

        Private Sub CopyLiterals(src As Byte(), ByRef ip As Integer, count As Integer)
            EnsureRoom(count)
            System.Array.Copy(src, ip, _decoded, _decodedLength, count)
            ip += count
            _decodedLength += count
        End Sub

        Private Sub CopyMatch(distance As Integer, count As Integer)
            If distance > _decodedLength Then Throw New System.IO.InvalidDataException("LZO1X: match distance before the start of the output.")
            EnsureRoom(count)
            Dim from = _decodedLength - distance
            ' Byte by byte, as the match may overlap its own output.
            For i = 0 To count - 1
                _decoded(_decodedLength + i) = _decoded(from + i)
            Next
            _decodedLength += count
        End Sub

        Public Overrides ReadOnly Property CanRead As Boolean = True
        Public Overrides ReadOnly Property CanSeek As Boolean = False
        Public Overrides ReadOnly Property CanWrite As Boolean = False
        Public Overrides ReadOnly Property Length As Long
            Get
                Throw New System.NotSupportedException()
            End Get
        End Property
        Public Overrides Property Position As Long
            Get
                Throw New System.NotSupportedException()
            End Get
            Set(value As Long)
                Throw New System.NotSupportedException()
            End Set
        End Property
        Public Overrides Sub Flush()
        End Sub
        Public Overrides Function Seek(offset As Long, origin As System.IO.SeekOrigin) As Long
            Throw New System.NotSupportedException()
        End Function
        Public Overrides Sub SetLength(value As Long)
            Throw New System.NotSupportedException()
        End Sub
        Public Overrides Sub Write(buffer As Byte(), offset As Integer, count As Integer)
            Throw New System.NotSupportedException()
        End Sub
    End Class
End Namespace
