Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers

Namespace FBX.Properties

''' <summary>
''' Double property.
''' </summary>
<DebuggerDisplay("{ToString()}")>
Public Class DoubleProperty
    Inherits PropertyBase(Of Double)

    ''' <summary>
    ''' Initializes a new instance of the <see cref="DoubleProperty"/> class.
    ''' </summary>
    Public Sub New()
        MyBase.New(FBXConstants.Properties.DoubleCode)
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the <see cref="DoubleProperty"/> class.
    ''' </summary>
    ''' <param name="value">The value.</param>
    Public Sub New(ByVal value As Double)
        Me.New()
        _value = value
    End Sub

    ''' <summary>
    ''' Gets the size of the data: the type code byte plus the 8-byte value.
    ''' </summary>
    Public Overrides ReadOnly Property DataSize As UInt32
        Get
            Return 9
        End Get
    End Property

    ''' <summary>
    ''' Reads the content of the property.
    ''' </summary>
    ''' <param name="reader">The reader.</param>
    Public Overrides Sub Read(ByVal reader As IUBinaryReader)
        _value = reader.ReadDouble()
    End Sub

    ''' <summary>
    ''' Writes the content of the property.
    ''' </summary>
    ''' <param name="writer">The writer.</param>
    Protected Overrides Sub WriteValue(ByVal writer As IUBinaryWriter)
        writer.WriteDouble(_value)
    End Sub

End Class
End Namespace
