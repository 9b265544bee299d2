Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers

Namespace FBX.Properties

''' <summary>
''' Raw data property.
''' </summary>
<DebuggerDisplay("{ToString()}")>
Public Class RawDataProperty
    Inherits PropertyBase(Of Byte())

    Private _lenght As UInt32

    ''' <summary>
    ''' Initializes a new instance of the <see cref="RawDataProperty"/> class.
    ''' </summary>
    Public Sub New()
        MyBase.New(FBXConstants.Properties.RawDataCode)
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the <see cref="RawDataProperty"/> class.
    ''' </summary>
    ''' <param name="value">The value.</param>
    Public Sub New(ByVal value As Byte())
        Me.New()

        ' The length is taken from the array so that the prefix WriteValue writes always matches
        ' the bytes that follow it. A null value throws here.
        _lenght = value.Length
        _value = value
    End Sub

    ''' <summary>
    ''' Gets the size of the data.
    ''' </summary>
    ''' <value>
    ''' The size of the data.
    ''' </value>
    Public Overrides ReadOnly Property DataSize As UInt32
        Get
            ' Five bytes of overhead sit on top of the payload: the 4-byte length prefix written
            ' by WriteValue, plus one more byte. The Single property has the same overhead. For
            ' example, 10 bytes of data give a size of 15.
            Return 5 + _lenght
        End Get
    End Property

    ''' <summary>
    ''' Reads the content of the property.
    ''' </summary>
    ''' <param name="reader">The reader.</param>
    Public Overrides Sub Read(ByVal reader As IUBinaryReader)
        _lenght = reader.ReadUInt32()
        ' Exactly the number of bytes given by the prefix is read, so the stream ends up just past
        ' the payload.
        _value = reader.ReadBytes(_lenght)
    End Sub

    ''' <summary>
    ''' Writes the content of the property.
    ''' </summary>
    ''' <param name="writer">The writer.</param>
    Protected Overrides Sub WriteValue(ByVal writer As IUBinaryWriter)
        writer.WriteUInt32(_lenght)
        writer.WriteBytes(_value)
    End Sub

    ''' <summary>
    ''' Returns a <see cref="System.String" /> that represents this instance.
    ''' </summary>
    ''' <returns>
    ''' A <see cref="System.String" /> that represents this instance.
    ''' </returns>
    Public Overrides Function ToString() As String
        Return $"{_lenght}B (Raw data)"
    End Function

End Class
End Namespace
