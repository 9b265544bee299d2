Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers

Namespace FBX.Properties

''' <summary>
''' Single property.
''' </summary>
<DebuggerDisplay("{ToString()}")>
Public Class SingleProperty
    Inherits PropertyBase(Of Single)

    ''' <summary>
    ''' Initializes a new instance of the <see cref="SingleProperty"/> class.
    ''' </summary>
    Public Sub New()
        ' The uppercase "F" marks a scalar single. Arrays of singles use the lowercase "f".
        MyBase.New(FBXConstants.Properties.SingleCode)
    End Sub

    ''' <summary>
    ''' Gets the size of the data.
    ''' </summary>
    ''' <value>
    ''' The size of the data.
    ''' </value>
    Public Overrides ReadOnly Property DataSize As UInt32
        Get
            ' The 4-byte single plus one byte of overhead, the same extra byte that the other
            ' properties add on top of their payload.
            Return 5
        End Get
    End Property

    ''' <summary>
    ''' Reads the content of the property.
    ''' </summary>
    ''' <param name="reader">The reader.</param>
    Public Overrides Sub Read(ByVal reader As IUBinaryReader)
        _value = reader.ReadSingle()
    End Sub

    ''' <summary>
    ''' Writes the content of the property.
    ''' </summary>
    ''' <param name="writer">The writer.</param>
    Protected Overrides Sub WriteValue(ByVal writer As IUBinaryWriter)
        writer.WriteSingle(_value)
    End Sub

End Class
End Namespace
