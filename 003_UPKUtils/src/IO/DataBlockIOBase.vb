Imports System.IO
Imports UPK.Utils.Data.Blocks

Namespace IO
    ''' <summary>
    ''' Per-block IO that maps global package offsets onto a 0-based base stream by subtracting the
    ''' block's uncompressed start.
    ''' </summary>
    Public MustInherit Class DataBlockIOBase
        Implements IDataBlockIO

        Protected ReadOnly _dataBlock As IDataBlock
        Protected ReadOnly _startOffset As Long
        Private disposedValue As Boolean
        ''' <summary>
        ''' Global position in the package
        ''' </summary>
        ''' <returns></returns>
        Public MustOverride ReadOnly Property Position As Long Implements IDataBlockIO.Position
        ''' <summary>
        ''' Seek of the base stream. 0 based.
        ''' </summary>
        ''' <param name="offset"></param>
        Protected MustOverride Sub BaseStreamSeek(offset As Long)

        Public Sub New(dataBlock As IDataBlock)
            If dataBlock Is Nothing Then Throw New ArgumentNullException(NameOf(dataBlock))
            Me._dataBlock = dataBlock
            ' Captured once as a value, so every Seek uses the block start as it was at
            ' construction.
            _startOffset = dataBlock.UncompressedDataRange.Offset
        End Sub

        Public ReadOnly Property DataRange As IDataRange Implements IDataBlockIO.DataRange
            Get
                Return Me._dataBlock.UncompressedDataRange
            End Get
        End Property

        Public ReadOnly Property RemainingDataSize As Long Implements IDataBlockIO.RemainingDataSize
            Get
                ' EndOffset is inclusive, hence the +1: for range 100-199 at Position 150, 50
                ' bytes remain. At 200 the result is 0.
                Return Me.DataRange.EndOffset - Me.Position + 1
            End Get
        End Property

        ''' <summary>
        ''' Set the position of the stream by adjusting <paramref name="offset"/> to be 0-based.
        ''' Custom seek: <br/>
        ''' Begin = global offset<br/>
        ''' Current = local offset
        ''' </summary>
        ''' <param name="offset">Global position</param>
        Public Sub Seek(offset As Long, origin As SeekOrigin) Implements IDataBlockIO.Seek
            ' Only SeekOrigin.Begin is accepted; Current and End throw.
            If origin <> SeekOrigin.Begin Then
                Throw New InvalidOperationException($"{Me.GetType().Name}: Seek origin {origin} not supported")
            End If
            ' A block starting at 4096 turns Seek(4100) into base offset 4. Offsets before the
            ' start become negative, with no range check here.
            Dim baseStreamOffset As Long = offset - _startOffset
            BaseStreamSeek(baseStreamOffset)
        End Sub

        Protected Overridable Sub OnDispose()
        End Sub

        ''' <summary>
        ''' OnDispose runs at most once, and only through Dispose(), never from a finalizer.
        ''' </summary>
        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not disposedValue Then
                If disposing Then OnDispose()

                disposedValue = True
            End If
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code. Put cleanup code in 'Dispose' method
            Dispose(disposing:=True)
            GC.SuppressFinalize(Me)
        End Sub

    End Class
End Namespace
