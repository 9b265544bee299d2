Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers

Namespace FBX.Properties

''' <summary>
''' Int64 array property.
''' </summary>
<DebuggerDisplay("{ToString()}")>
Public Class Int64ArrayProperty
    Inherits ArrayPropertyBase(Of Int64)

    Public Sub New()
        MyBase.New(FBXConstants.Properties.Int64ArrayCode)
    End Sub

    ''' <summary>
    ''' This must stay 8 to match the int64 read and written for each item.
    ''' </summary>
    Protected Overrides ReadOnly Property ItemSize As UInt32
        Get
            Return 8
        End Get
    End Property

    Protected Overrides Function ReadItem(reader As IUBinaryReader) As Int64
        Return reader.ReadInt64()
    End Function

    Protected Overrides Sub WriteItem(writer As IUBinaryWriter, value As Int64)
        writer.WriteInt64(value)
    End Sub

End Class
End Namespace
