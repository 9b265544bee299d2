Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers

Namespace FBX.Properties

''' <summary>
''' Bool array property, one byte per item.
''' </summary>
<DebuggerDisplay("{ToString()}")>
Public Class BoolArrayProperty
    Inherits ArrayPropertyBase(Of Byte)

    Public Sub New()
        MyBase.New(FBXConstants.Properties.BoolArrayCode)
    End Sub

    ''' <summary>
    ''' This must stay 1 to match the byte read and written for each item.
    ''' </summary>
    Protected Overrides ReadOnly Property ItemSize As UInt32
        Get
            Return 1
        End Get
    End Property

    Protected Overrides Function ReadItem(reader As IUBinaryReader) As Byte
        Return reader.ReadByte()
    End Function

    Protected Overrides Sub WriteItem(writer As IUBinaryWriter, value As Byte)
        writer.WriteByte(value)
    End Sub

End Class
End Namespace
