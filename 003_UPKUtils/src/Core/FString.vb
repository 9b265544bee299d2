Imports System
Imports UPK.Utils.IO
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.PackageProfiles

Namespace Core
''' <summary>
''' A length-prefixed string. A positive prefix means one byte per character, a negative prefix
''' means that many UTF-16 units, and zero means empty. When IsEndedWithZero is set, the count
''' includes a terminating zero.
''' </summary>
Public Class FString
    Inherits FileDataBase

    ''' <summary>
    ''' _asciiBytes or _unicodeChars hold the encoded payload that Write emits verbatim, terminator
    ''' included.
    ''' </summary>
    Private _asciiBytes() As Byte
    Private _unicodeChars As List(Of UInt16)
    ''' <summary>
    ''' This is the signed prefix as stored. _decodedLenght is its absolute value, in characters.
    ''' </summary>
    Private _encodedLenght As Int32
    Private _decodedLenght As Int32

    Public Property Format As FStringFormat
    Public Property Value As String
    Public Property IsEndedWithZero As Boolean = True
    Public Property IsLenghtAsByte As Boolean = False

    ''' <summary>
    ''' The result comes from _decodedLenght, so it reflects the last Read or Update. For "abc" with
    ''' a terminator it is 4+4=8 as ASCII and 4+8=12 as Unicode; a byte prefix replaces the 4 with
    ''' 1.
    ''' </summary>
    Public Overrides Function GetCalculatedLocalDataSize(profile As IPackageProfile) As Long
        Dim lenghtSize As Int32 = 0

        If IsLenghtAsByte Then
            lenghtSize = 1
        Else
            lenghtSize = 4
        End If

        Dim size As Int32 = lenghtSize
        If Format = FStringFormat.ASCII Then
            size += _decodedLenght
        Else
            size += _decodedLenght * 2
        End If

        Return size
    End Function

    Public Overrides Function ToString() As String
        Return Value
    End Function

    ''' <summary>
    ''' Format is set before Update so the value is encoded as single bytes with the terminator
    ''' appended when IsEndedWithZero is set.
    ''' </summary>
    Public Shared Function CreateASCIISTring(value As String) As FString
        If String.IsNullOrEmpty(value) Then
            Throw New ArgumentNullException(NameOf(value))
        End If

        Dim newValue As New FString()
        newValue.Format = FStringFormat.ASCII
        newValue.Update(value)
        Return newValue
    End Function

    ''' <summary>
    ''' Writes the prefix and then the cached payload. Value itself is never re-encoded here, so
    ''' Update must run after Value changes.
    ''' </summary>
    Public Overloads Sub Write(writer As IUBinaryWriter)
        If IsLenghtAsByte Then
            ' CByte accepts only 0 to 255 and throws OverflowException otherwise, and Unicode
            ' prefixes are negative.
            writer.WriteByte(CByte(_encodedLenght))
        Else
            writer.WriteInt32(_encodedLenght)
        End If

        If _encodedLenght = 0 Then Return

        If Format = FStringFormat.ASCII Then
            writer.WriteBytes(_asciiBytes)
        Else
            For Each txtChar In _unicodeChars
                writer.WriteUInt16(txtChar)
            Next
        End If
    End Sub

    ''' <summary>
    ''' With loadData False the payload is skipped by seeking. Value and the cached buffers then
    ''' keep whatever they held before.
    ''' </summary>
    Public Overloads Sub Read(reader As IUBinaryReader, Optional loadData As Boolean = True)
        If IsLenghtAsByte Then
            ' A byte prefix cannot be negative, so this path only yields ASCII or empty.
            _encodedLenght = reader.ReadByte()
        Else
            _encodedLenght = reader.ReadInt32(IODataType.FStringLenght)
        End If

        If _encodedLenght > 0 Then
            'Ascii
            Format = FStringFormat.ASCII
            _decodedLenght = _encodedLenght

            If loadData Then
                _asciiBytes = reader.ReadBytes(_decodedLenght)
                ' The terminator is dropped from Value but kept in _asciiBytes. For example,
                ' prefix 4 with bytes a, b, c, 0 gives "abc", and Write reproduces all 4 bytes.
                Value = System.Text.Encoding.ASCII.GetString(_asciiBytes.Take(_decodedLenght - If(IsEndedWithZero, 1, 0)).ToArray())
            Else
                reader.Seek(_decodedLenght, System.IO.SeekOrigin.Current)
            End If
        ElseIf _encodedLenght < 0 Then
            'Unicode, the encoded length is negative for unicode strings
            Format = FStringFormat.Unicode
            _decodedLenght = -1 * _encodedLenght

            If loadData Then
                _unicodeChars = New List(Of UInt16)()
                Value = String.Empty
                For i As Int32 = 0 To _decodedLenght - 1
                    Dim txtChar As UInt16 = reader.ReadUInt16()
                    _unicodeChars.Add(txtChar)

                    ' The last unit is kept in _unicodeChars but left out of Value when the string
                    ' is terminated.
                    If i < _decodedLenght - If(IsEndedWithZero, 1, 0) Then
                        Value &= ChrW(txtChar)
                    End If
                Next
            Else
                reader.Seek(_decodedLenght * 2, System.IO.SeekOrigin.Current)
            End If
        Else
            ' A zero prefix leaves Format and the cached buffers unchanged.
            Value = String.Empty
        End If
    End Sub

    Public Sub Update(value As String, isUnicode As Boolean)
        If isUnicode Then
            Format = FStringFormat.Unicode
        Else
            Format = FStringFormat.ASCII
        End If
        Update(value)
    End Sub

    ''' <summary>
    ''' Length and buffers follow the current Format, and value must not be Nothing. For example,
    ''' "hi" as Unicode with a terminator gives decoded 3, encoded -3, and units h, i, 0.
    ''' </summary>
    Public Sub Update(value As String)
        If IsEndedWithZero Then
            _decodedLenght = value.Count() + 1 'ending zero char
        Else
            _decodedLenght = value.Count()
        End If

        If Format = FStringFormat.ASCII Then
            _encodedLenght = _decodedLenght 'Positive number if ascii
            If IsEndedWithZero Then
                ' The ASCII encoder emits one byte per character and substitutes '?' for non-ASCII
                ' characters, so the byte count still matches _decodedLenght.
                _asciiBytes = System.Text.Encoding.ASCII.GetBytes(value).Append(CByte(0)).ToArray()
            Else
                _asciiBytes = System.Text.Encoding.ASCII.GetBytes(value).ToArray()
            End If
        Else
            _encodedLenght = -1 * _decodedLenght 'Negative number if unicode

            If _unicodeChars Is Nothing Then
                _unicodeChars = New List(Of UInt16)()
            Else
                _unicodeChars.Clear()
            End If

            For i As Int32 = 0 To value.Count() - 1
                ' Each Char becomes its UTF-16 code unit.
                _unicodeChars.Add(Convert.ToUInt16(value(i)))
            Next

            If IsEndedWithZero Then
                _unicodeChars.Add(CUShort(0))
            End If
        End If

        Me.Value = value
    End Sub

    ''' <summary>
    ''' Returns only the payload size, without the prefix. It uses the format argument rather than
    ''' the Format property.
    ''' </summary>
    Public Function GetStringDataSize(value As String, format As FStringFormat) As Int32
        Dim count As Int32 = value.Count()
        If IsEndedWithZero Then
            count += 1 'ending zero char
        End If

        If format = FStringFormat.Unicode Then
            Return count * 2
        Else
            Return count
        End If
    End Function

    ''' <summary>
    ''' Always loads the payload; only a direct call to Read can skip it.
    ''' </summary>
    Protected Overrides Sub ReadData(reader As IUBinaryReader, profile As IPackageProfile)
        Read(reader, True)
    End Sub

    Protected Overrides Sub WriteData(writer As IUBinaryWriter, profile As IPackageProfile)
        Write(writer)
    End Sub
End Class
End Namespace
