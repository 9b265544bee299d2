Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers

Namespace FBX.Properties

''' <summary>
''' Int32 array property.
''' </summary>
<DebuggerDisplay("{ToString()}")>
Public Class Int32ArrayProperty
    Inherits ArrayPropertyBase(Of Int32)

    Public Sub New()
        MyBase.New(FBXConstants.Properties.Int32ArrayCode)
    End Sub

    Public Sub New(ByVal value As IEnumerable(Of Int32))
        MyBase.New(FBXConstants.Properties.Int32ArrayCode, value)
    End Sub

    ''' <summary>
    ''' This must stay 4 to match the int32 read and written for each item.
    ''' </summary>
    Protected Overrides ReadOnly Property ItemSize As UInt32
        Get
            Return 4
        End Get
    End Property

    Protected Overrides Function ReadItem(reader As IUBinaryReader) As Int32
        Return reader.ReadInt32()
    End Function

    Protected Overrides Sub WriteItem(writer As IUBinaryWriter, value As Int32)
        writer.WriteInt32(value)
    End Sub

End Class
End Namespace
