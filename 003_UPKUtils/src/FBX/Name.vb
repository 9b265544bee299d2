' Holds an FBX name as a one-byte length followed by that many ASCII bytes, read and written
' through the project's binary reader and writer.
Imports System.Text
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers

Namespace FBX
    ''' <summary>
    ''' An FBX element name.
    ''' </summary>
    <DebuggerDisplay("{ToString()}")>
    Public Class Name
        Private _lenght As Byte
        Private _chars As Byte()
        Private _Value As String

        Public Sub New()

        End Sub

        Public Sub New(value As String)
            ' CByte throws OverflowException for strings longer than 255 characters.
            _lenght = CByte(value.Length)
            _chars = Encoding.ASCII.GetBytes(value)
            _Value = value
        End Sub

        Public ReadOnly Property Value As String
            Get
                Return _Value
            End Get
        End Property

        Public ReadOnly Property IsNull As Boolean
            Get
                ' A Name made by the parameterless constructor has length 0, so it counts as null
                ' and writes only its length byte.
                Return _lenght = 0
            End Get
        End Property

        Public Sub Read(reader As IUBinaryReader)

            _lenght = reader.ReadByte()
            _chars = reader.ReadBytes(_lenght)

            _Value = Encoding.ASCII.GetString(_chars)
        End Sub

        Public Sub Write(writer As IUBinaryWriter)
            ' The length byte goes out before the bytes are re-encoded from Value, so a mismatch
            ' throws only after output has already been written.
            writer.WriteByte(_lenght)

            If _lenght > 0 Then

                _chars = Encoding.ASCII.GetBytes(_Value)
                writer.WriteBytes(_chars)

                If (_chars.Length <> _lenght) Then
                    Throw New InvalidOperationException($"Invalid name write lenght {_chars.Length}. Expected {_lenght}")
                End If

            End If
        End Sub

        Public Function GetDataSize() As UInt32
            ' For example, "Scene" gives 1 + 5 = 6 bytes.
            Return CUInt(1 + _lenght)
        End Function

        Public Overrides Function ToString() As String
            Return Value
        End Function
    End Class
End Namespace
