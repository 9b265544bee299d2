Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers

Namespace FBX.Properties

''' <summary>
''' One typed property of a node record: a one-byte type code followed by the value.
''' </summary>
Public MustInherit Class PropertyBase

    Private ReadOnly _charCode As Char

    ''' <summary>
    ''' Initializes a new instance of the <see cref="PropertyBase"/> class.
    ''' </summary>
    ''' <param name="code">The type code (see FBXConstants.Properties).</param>
    Protected Sub New(ByVal code As Char)
        _charCode = code
    End Sub

    Public ReadOnly Property CharCode As Char
        Get
            Return _charCode
        End Get
    End Property

    ''' <summary>
    ''' Gets the size of the data, the type code byte included.
    ''' </summary>
    Public MustOverride ReadOnly Property DataSize As UInt32

    ''' <summary>
    ''' Reads the content of the property. The type code was already read by FBXPropertyReader.
    ''' </summary>
    ''' <param name="reader">The reader.</param>
    Public MustOverride Sub Read(ByVal reader As IUBinaryReader)

    ''' <summary>
    ''' Nothing to refresh for the fixed-size properties.
    ''' </summary>
    Public Overridable Sub RefreshSize()
    End Sub

    ''' <summary>
    ''' Writes the type code, then the content.
    ''' </summary>
    ''' <param name="writer">The writer.</param>
    Public Sub Write(ByVal writer As IUBinaryWriter)
        writer.WriteByte(Convert.ToByte(_charCode))
        WriteValue(writer)
    End Sub

    ''' <summary>
    ''' Writes the content of the property.
    ''' </summary>
    ''' <param name="writer">The writer.</param>
    Protected MustOverride Sub WriteValue(ByVal writer As IUBinaryWriter)

End Class

''' <summary>
''' A property holding one value.
''' </summary>
Public MustInherit Class PropertyBase(Of T)
    Inherits PropertyBase

    Friend _value As T

    Protected Sub New(ByVal code As Char)
        MyBase.New(code)
    End Sub

    Public Overrides Function ToString() As String
        Return $"{_value}"
    End Function

End Class
End Namespace
