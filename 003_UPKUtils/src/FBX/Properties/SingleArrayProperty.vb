' Reads and writes an FBX array property whose items are 4-byte single-precision floats. It
' supplies the item size and the per-item read and write steps to the generic array base.
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers

Namespace FBX.Properties

''' <summary>
''' Single array property.
''' </summary>
<DebuggerDisplay("{ToString()}")>
Public Class SingleArrayProperty
    Inherits ArrayPropertyBase(Of Single)

    Public Sub New()
        MyBase.New(FBXConstants.Properties.SingleArrayCode)
    End Sub

    ''' <summary>
    ''' Must equal the bytes that ReadItem and WriteItem move for each item, which is four for a
    ''' Single.
    ''' </summary>
    Protected Overrides ReadOnly Property ItemSize As UInt32
        Get
            Return 4
        End Get
    End Property

    Protected Overrides Function ReadItem(reader As IUBinaryReader) As Single
        Return reader.ReadSingle()
    End Function

    Protected Overrides Sub WriteItem(writer As IUBinaryWriter, value As Single)
        writer.WriteSingle(value)
    End Sub

End Class
End Namespace
