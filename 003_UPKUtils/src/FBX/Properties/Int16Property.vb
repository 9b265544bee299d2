Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers

Namespace FBX.Properties

''' <summary>
''' Int16 property.
''' </summary>
<DebuggerDisplay("{ToString()}")>
Public Class Int16Property
    Inherits PropertyBase(Of Int16)

    ''' <summary>
    ''' Initializes a new instance of the <see cref="Int16Property"/> class.
    ''' </summary>
    Public Sub New()
        MyBase.New(FBXConstants.Properties.Int16Code)
    End Sub

    ''' <summary>
    ''' Gets the size of the data: the type code byte plus the 2-byte value.
    ''' </summary>
    Public Overrides ReadOnly Property DataSize As UInt32
        Get
            Return 3
        End Get
    End Property

    ''' <summary>
    ''' Reads the content of the property.
    ''' </summary>
    ''' <param name="reader">The reader.</param>
    Public Overrides Sub Read(ByVal reader As IUBinaryReader)
        _value = reader.ReadInt16()
    End Sub

    ''' <summary>
    ''' Writes the content of the property.
    ''' </summary>
    ''' <param name="writer">The writer.</param>
    Protected Overrides Sub WriteValue(ByVal writer As IUBinaryWriter)
        writer.WriteInt16(_value)
    End Sub

End Class
End Namespace
