' Declares typed writes of package data, including a given number of null bytes. Overloads let
' WriteInt32 take an Int64 and WriteUInt32 take a Long, so wider values can be passed directly.
Namespace IO.Writers
    Public Interface IUBinaryWriter
        Inherits IUBinaryIO

#Region "Methods"
        Sub WriteByte(value As Byte)
        Sub WriteBytes(value As Byte())
        Sub WriteNullBytes(count As Long)
        Sub WriteInt16(value As Int16)
        Sub WriteInt32(value As Int32)
        Sub WriteInt32(value As Int64)
        Sub WriteInt64(value As Int64)
        Sub WriteUInt16(value As UInt16)
        Sub WriteUInt32(value As UInt32)
        Sub WriteUInt32(value As Long)
        Sub WriteUInt64(value As UInt64)
        Sub WriteSingle(value As Single)
        Sub WriteDouble(value As Double)
#End Region

    End Interface
End Namespace
