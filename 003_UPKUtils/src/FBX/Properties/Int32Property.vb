Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers

Namespace FBX.Properties

''' <summary>
''' Int32 property.
''' </summary>
<DebuggerDisplay("{ToString()}")>
Public Class Int32Property
    Inherits PropertyBase(Of Int32)

    ''' <summary>
    ''' Initializes a new instance of the <see cref="Int32Property"/> class.
    ''' </summary>
    Public Sub New()
        MyBase.New(FBXConstants.Properties.Int32Code)
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the <see cref="Int32Property"/> class.
    ''' </summary>
    ''' <param name="value">The value.</param>
    Public Sub New(ByVal value As Int32)
        Me.New()
        _value = value
    End Sub

    ''' <summary>
    ''' Gets the size of the data: the type code byte plus the 4-byte value.
    ''' </summary>
    Public Overrides ReadOnly Property DataSize As UInt32
        Get
            Return 5
        End Get
    End Property

    ''' <summary>
    ''' Reads the content of the property.
    ''' </summary>
    ''' <param name="reader">The reader.</param>
    Public Overrides Sub Read(ByVal reader As IUBinaryReader)
        _value = reader.ReadInt32()
    End Sub

    ''' <summary>
    ''' Writes the content of the property.
    ''' </summary>
    ''' <param name="writer">The writer.</param>
    Protected Overrides Sub WriteValue(ByVal writer As IUBinaryWriter)
        writer.WriteInt32(_value)
    End Sub

End Class
End Namespace
