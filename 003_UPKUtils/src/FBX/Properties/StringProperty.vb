Imports System.Text
Imports UPK.Utils.IO
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers

Namespace FBX.Properties

''' <summary>
''' String property.
''' </summary>
<DebuggerDisplay("{ToString()}")>
Public Class StringProperty
    Inherits PropertyBase(Of String)

    Private _lenght As UInt32
    Private _chars As Byte()
    Private _value1 As String
    Private _value2 As String

    ''' <summary>
    ''' Initializes a new instance of the <see cref="StringProperty"/> class.
    ''' </summary>
    Public Sub New()
        MyBase.New(FBXConstants.Properties.StringCode)
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the <see cref="StringProperty"/> class.
    ''' </summary>
    ''' <param name="value">The value.</param>
    Public Sub New(ByVal value As String)
        Me.New()

        ' This is a character count, while _chars holds ASCII bytes. ASCII encodes one byte per
        ' character, so the two agree and the length check in WriteValue passes.
        _lenght = value.Length
        _chars = Encoding.ASCII.GetBytes(value)
        _value = value
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the <see cref="StringProperty"/> class.
    ''' </summary>
    ''' <param name="value1">The value1.</param>
    ''' <param name="value2">The value2.</param>
    Public Sub New(ByVal value1 As String, ByVal value2 As String)
        Me.New()

        ' The two-part layout is value1, then the bytes 0 and 1, then value2. For example, "ab"
        ' and "cde" give 2 + 2 + 3 = 7 bytes.
        _lenght = value1.Length + 2 + value2.Length
        _chars = Encoding.ASCII.GetBytes(value1)
        _chars = _chars.Concat(New Byte() {0, 1}).ToArray()
        _chars = _chars.Concat(Encoding.ASCII.GetBytes(value2)).ToArray()
        ' This joined text is only for display. WriteValue writes _chars, not this.
        _value = value1 & " :: " & value2
        _value1 = value1
        _value2 = value2
    End Sub

    Public ReadOnly Property Value1 As String
        Get
            Return _value1
        End Get
    End Property

    Public ReadOnly Property Value2 As String
        Get
            Return _value2
        End Get
    End Property

    ''' <summary>
    ''' Gets the size of the data.
    ''' </summary>
    ''' <value>
    ''' The size of the data.
    ''' </value>
    Public Overrides ReadOnly Property DataSize As UInt32
        Get
            ' The 4-byte length prefix plus one byte of overhead, plus the character bytes.
            Return 5 + CType(_lenght, Long)
        End Get
    End Property

    ''' <summary>
    ''' Reads the content of the property.
    ''' </summary>
    ''' <param name="reader">The reader.</param>
    Public Overrides Sub Read(ByVal reader As IUBinaryReader)
        _lenght = reader.ReadUInt32()
        ' A zero length reads nothing, so the chars and values stay as they were. Writing a zero
        ' length emits only the prefix.
        If _lenght > 0 Then
            ' Read chars
            _chars = reader.ReadBytes(_lenght)

            Dim values = GetValues(_chars)
            _value = String.Join(" :: ", values)

            ' First value
            If values.Count > 0 Then _value1 = values(0)
            ' Second value
            If values.Count > 1 Then _value2 = values(1)
        End If
    End Sub

    ''' <summary>
    ''' Writes the content of the property.
    ''' </summary>
    ''' <param name="writer">The writer.</param>
    Protected Overrides Sub WriteValue(ByVal writer As IUBinaryWriter)
        writer.WriteUInt32(_lenght)
        If _lenght > 0 Then
            ' The length prefix is written before this check, so a mismatch throws after the
            ' prefix is already in the stream.
            If _chars.Length <> _lenght Then Throw New InvalidOperationException($"Invalid string write lenght {_chars.Length}. Expected {_lenght}")
            writer.WriteBytes(_chars)
        End If
    End Sub

    ''' <summary>
    ''' Printable ASCII (space through tilde) is kept. A 0 followed later by a 1 ends a value. Any
    ''' other byte, including a second 0 or a 1 with no 0 before it, becomes "?". For example,
    ''' "ab",0,1,"cde" gives {"ab", "cde"}.
    ''' </summary>
    Private Function GetValues(ByVal chars As Byte()) As IEnumerable(Of String)
        Dim result As New List(Of String)

        Dim charList As New List(Of Byte)
        Dim firstSeparator As Boolean = False
        For i As Integer = 0 To chars.Length - 1
            If chars(i) >= Convert.ToByte(" "c) AndAlso chars(i) <= Convert.ToByte("~"c) Then
                charList.Add(chars(i))
            ElseIf chars(i) = 0 AndAlso Not firstSeparator Then
                firstSeparator = True
            ElseIf chars(i) = 1 AndAlso firstSeparator Then
                ' Create string from chars
                If charList.Any Then
                    result.Add(Encoding.ASCII.GetString(charList.ToArray()))
                    charList.Clear()
                Else
                    ' An empty value is kept so that the later values stay in their positions.
                    result.Add(String.Empty)
                End If

                firstSeparator = False
            Else
                ' Unexpected char (?)
                charList.Add(Convert.ToByte("?"c))
            End If
        Next

        ' Trailing text with no separator becomes the last value. If the bytes end right after 0
        ' and 1, no empty value is added, so Value2 stays Nothing.
        If charList.Any Then
            result.Add(Encoding.ASCII.GetString(charList.ToArray()))
        End If

        Return result
    End Function

End Class
End Namespace
