Imports UPK.Utils.IO
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers

Namespace FBX.Properties

''' <summary>
''' Array property: element count, encoding and byte length (each a UInt32), then the items. With
''' encoding 1 the items are zlib-compressed and the byte length is the compressed one.
''' </summary>
Public MustInherit Class ArrayPropertyBase(Of T)
    Inherits PropertyBase

    Friend _value As T() = New T() {}

    ''' <summary>
    ''' 0 = plain items (what is written for new arrays), 1 = zlib.
    ''' </summary>
    Private _encoding As UInt32
    ''' <summary>
    ''' The compressed bytes as read, written back unchanged so that DataSize stays the read size.
    ''' </summary>
    Private _compressedData As Byte()

    Protected Sub New(ByVal code As Char)
        MyBase.New(code)
    End Sub

    Protected Sub New(ByVal code As Char, ByVal value As IEnumerable(Of T))
        MyBase.New(code)
        _value = value.ToArray()
    End Sub

    Protected MustOverride ReadOnly Property ItemSize As UInt32

    Protected MustOverride Function ReadItem(ByVal reader As IUBinaryReader) As T

    Protected MustOverride Sub WriteItem(ByVal writer As IUBinaryWriter, ByVal value As T)

    ''' <summary>
    ''' Gets the size of the data: type code, count, encoding, byte length and the items.
    ''' </summary>
    Public Overrides ReadOnly Property DataSize As UInt32
        Get
            Return 13 + ByteLength
        End Get
    End Property

    Private ReadOnly Property ByteLength As UInt32
        Get
            If _encoding = 1 Then Return CUInt(_compressedData.Length)
            Return CUInt(_value.Length) * ItemSize
        End Get
    End Property

    Public Overrides Sub Read(ByVal reader As IUBinaryReader)
        Dim count = reader.ReadUInt32()
        _encoding = reader.ReadUInt32()
        Dim byteLength = reader.ReadUInt32()

        Dim items(CInt(count) - 1) As T
        Select Case _encoding
            Case 0
                For i = 0 To items.Length - 1
                    items(i) = ReadItem(reader)
                Next
            Case 1
                _compressedData = reader.ReadBytes(byteLength)
                Using output As New System.IO.MemoryStream()
                    Using input As New System.IO.MemoryStream(_compressedData), zlib As New System.IO.Compression.ZLibStream(input, System.IO.Compression.CompressionMode.Decompress)
                        zlib.CopyTo(output)
                    End Using
                    Using itemReader As New UUncompressedBinaryReader(output.ToArray(), 0, Endianness.LittleEndian)
                        For i = 0 To items.Length - 1
                            items(i) = ReadItem(itemReader)
                        Next
                    End Using
                End Using
            Case Else
                Throw New NotSupportedException($"FBX array encoding {_encoding} is not supported")
        End Select

        _value = items
    End Sub

    Protected Overrides Sub WriteValue(ByVal writer As IUBinaryWriter)
        writer.WriteUInt32(CUInt(_value.Length))
        writer.WriteUInt32(_encoding)
        writer.WriteUInt32(ByteLength)
        If _encoding = 1 Then
            writer.WriteBytes(_compressedData)
        Else
            For Each item In _value
                WriteItem(writer, item)
            Next
        End If
    End Sub

End Class
End Namespace
