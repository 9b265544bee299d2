' Reorders texture data between linear row order and a nested quadrant order, in either direction.
' Decode and Encode both call Process, which allocates an output of equal length and recurses
' through quadrants until it reaches leaves two pixels wide. At each leaf it copies rows of blocks
' between the linear position and a sequential cursor. Encoding seeks the source to the linear
' offset and writes to the destination sequentially. Decoding reads the source sequentially and
' seeks the destination, so one traversal serves both directions.
Namespace Images.Converters
Public Class PS3Decoder
    Public Shared Function Decode(imageData As Byte(), size As Coords, blockDataSize As Int32) As Byte()
        Return Process(imageData, size, blockDataSize, False)
    End Function

    Public Shared Function Encode(imageData As Byte(), size As Coords, blockDataSize As Int32) As Byte()
        Return Process(imageData, size, blockDataSize, True)
    End Function

    Public Shared Function Process(imageData As Byte(), size As Coords, blockDataSize As Int32, isEncoding As Boolean) As Byte()
        ' Recursion starts from the larger side, so a non-square image is walked as a square of
        ' that side.
        Dim imageWidth = Math.Max(size.X, size.Y)

        ' Images whose smaller side is under twice the block byte size are returned untouched.
        ' With 4-byte blocks, an 8x4 image is returned as is.
        If Math.Min(size.X, size.Y) < (blockDataSize * 2) Then Return imageData

        Dim newImageData = ByteArrays.Create(imageData.Length)

        Dim sourceSource = New SequentialByteArray(imageData)
        Dim targetSource = New SequentialByteArray(newImageData)
        Process(sourceSource, targetSource, imageWidth, 0, 0, imageWidth, blockDataSize, isEncoding)

        Return newImageData
    End Function

    Private Shared Sub Process(source As SequentialByteArray, dest As SequentialByteArray, imageWidth As Int32, x As Int32, y As Int32, blockPixelWidth As Int32, blockDataSize As Int32, isEncoding As Boolean)
        ' A leaf of width w copies w rows. Each row starts imageWidth·blockDataSize bytes after
        ' the previous one and moves w blocks.
        If blockPixelWidth <= 2 Then
            'Take an element in a matrix and copy the pixel data from it to the
            'correct locaiton in the output array.
            Dim pos = ((y * imageWidth) + x) * blockDataSize

            ' Leaves whose first byte is past the end are skipped. For an 8x4 image walked as 8x8,
            ' this drops the lower half.
            If pos >= source.Length Then Return

            Dim blockPixelWidth2 = blockPixelWidth - 1
            For i = 0 To blockPixelWidth2
                Dim posi = pos + (i * imageWidth * blockDataSize)

                If isEncoding Then
                    source.Seek(posi)
                Else
                    dest.Seek(posi)
                End If
                dest.Write(source, blockPixelWidth, blockDataSize)
            Next
        Else
            'Visit the four quadrants (0,0) (0,1) (1,0) and (1,1)
            blockPixelWidth = blockPixelWidth \ 2
            For yy As Int32 = 0 To 1
                For xx As Int32 = 0 To 1
                    ' Quadrants are visited top-left, top-right, bottom-left, bottom-right, and
                    ' the sequential side follows that nesting.
                    Process(source, dest, imageWidth, x + (xx * blockPixelWidth), y + (yy * blockPixelWidth), blockPixelWidth, blockDataSize, isEncoding)
                Next
            Next
        End If
    End Sub

    ''' <summary>
    ''' A byte array with a single cursor shared by reads and writes. Seek sets the cursor, and Read
    ''' and Write advance it.
    ''' </summary>
    Private Class SequentialByteArray
        Private ReadOnly _value As Byte()
        Private _index As Int32

        Public Sub New(value As Byte())
            _value = value
        End Sub

        Public ReadOnly Property Length As Int32
            Get
                Return _value.Length
            End Get
        End Property

        Public Function Read(count As Int32) As Byte()
            ' Near the end, Skip and Take return fewer bytes or none, but the cursor still
            ' advances by the full count.
            Dim result As Byte() = _value.Skip(_index).Take(count).ToArray()
            _index += count
            Return result
        End Function

        Public Sub Seek(index As Int32)
            _index = index
        End Sub

        Public Sub Write(source As SequentialByteArray, blockcount As Int32, blockSize As Int32)
            Dim publicBlockCount2 = blockcount - 1
            For block = 0 To publicBlockCount2
                Dim bytes As Byte() = source.Read(blockSize)

                Dim blockSize2 = blockSize - 1
                For i = 0 To blockSize2
                    ' Ends the whole write, without throwing, once the destination is full or the
                    ' source returned too few bytes.
                    If _index > _value.Length - 1 OrElse i > bytes.Length - 1 Then Return

                    _value(_index) = bytes(i)

                    _index += 1
                Next
            Next
        End Sub
    End Class
End Class
End Namespace
