Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers

Namespace FBX.Properties

''' <summary>
''' Bool property, one byte (for example "Y"c or 1 for true, as AddBool writes it).
''' </summary>
<DebuggerDisplay("{ToString()}")>
Public Class BoolProperty
    Inherits PropertyBase(Of Byte)

    ''' <summary>
    ''' Initializes a new instance of the <see cref="BoolProperty"/> class.
    ''' </summary>
    Public Sub New()
        MyBase.New(FBXConstants.Properties.BoolCode)
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the <see cref="BoolProperty"/> class.
    ''' </summary>
    ''' <param name="value">The value.</param>
    Public Sub New(ByVal value As Byte)
        Me.New()
        _value = value
    End Sub

    ''' <summary>
    ''' Gets the size of the data: the type code byte plus the 1-byte value.
    ''' </summary>
    Public Overrides ReadOnly Property DataSize As UInt32
        Get
            Return 2
        End Get
    End Property

    ''' <summary>
    ''' Reads the content of the property.
    ''' </summary>
    ''' <param name="reader">The reader.</param>
    Public Overrides Sub Read(ByVal reader As IUBinaryReader)
        _value = reader.ReadByte()
    End Sub

    ''' <summary>
    ''' Writes the content of the property.
    ''' </summary>
    ''' <param name="writer">The writer.</param>
    Protected Overrides Sub WriteValue(ByVal writer As IUBinaryWriter)
        writer.WriteByte(_value)
    End Sub

End Class
End Namespace
