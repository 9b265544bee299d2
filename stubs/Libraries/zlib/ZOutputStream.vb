' Small replacement for ComponentAce.Compression.Libs.zlib (zlib.net), which no registry serves; members = only those the project calls.
' Hands on to System.IO.Compression.ZLibStream (zlib format, RFC 1950). Built with a level it compresses
' what is written into output; built without one it inflates what is written into output.
' finish writes everything still pending to output; Dispose finishes too. output stays open.
Namespace ComponentAce.Compression.Libs.zlib
    Public Class ZOutputStream
        Inherits System.IO.Stream

        Private ReadOnly _output As System.IO.Stream
        Private ReadOnly _deflater As System.IO.Compression.ZLibStream
        Private ReadOnly _compressed As System.IO.MemoryStream
        Private _finished As Boolean

        ''' <summary>Compresses what is written, at level -1 (default) or 0-9.</summary>
        Public Sub New(output As System.IO.Stream, level As Integer)
            _output = output
            Dim options As New System.IO.Compression.ZLibCompressionOptions With {.CompressionLevel = level}
            _deflater = New System.IO.Compression.ZLibStream(output, options, leaveOpen:=True)
        End Sub

        ''' <summary>Inflates what is written; the compressed bytes are gathered and inflated by finish.</summary>
        Public Sub New(output As System.IO.Stream)
            _output = output
            _compressed = New System.IO.MemoryStream()
        End Sub

        Public Overrides Sub Write(buffer As Byte(), offset As Integer, count As Integer)
            If _finished Then Throw New System.ObjectDisposedException(NameOf(ZOutputStream))
            If _deflater IsNot Nothing Then
                _deflater.Write(buffer, offset, count)
            Else
                _compressed.Write(buffer, offset, count)
            End If
        End Sub

        Public Sub finish()
            If _finished Then Return
            _finished = True
            If _deflater IsNot Nothing Then
                _deflater.Dispose()
            Else
                _compressed.Position = 0
                Using inflater As New System.IO.Compression.ZLibStream(_compressed, System.IO.Compression.CompressionMode.Decompress)
                    inflater.CopyTo(_output)
                End Using
            End If
            _output.Flush()
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then finish()
            MyBase.Dispose(disposing)
        End Sub

        Public Overrides Sub Flush()
            If Not _finished AndAlso _deflater IsNot Nothing Then _deflater.Flush()
        End Sub

        Public Overrides ReadOnly Property CanRead As Boolean = False
        Public Overrides ReadOnly Property CanSeek As Boolean = False
        Public Overrides ReadOnly Property CanWrite As Boolean
            Get
                Return Not _finished
            End Get
        End Property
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
        Public Overrides Function Read(buffer As Byte(), offset As Integer, count As Integer) As Integer
            Throw New System.NotSupportedException()
        End Function
        Public Overrides Function Seek(offset As Long, origin As System.IO.SeekOrigin) As Long
            Throw New System.NotSupportedException()
        End Function
        Public Overrides Sub SetLength(value As Long)
            Throw New System.NotSupportedException()
        End Sub
    End Class
End Namespace
