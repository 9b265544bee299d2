' Declares reads of bytes, integers and floating-point values from package data. The Int32, Int64
' and UInt32 reads take an IODataType tag that defaults to Any.
Namespace IO.Readers
    Public Interface IUBinaryReader
        Inherits IUBinaryIO

#Region "Methods"
        Function ReadByte() As Byte
        ''' <summary>
        ''' The count is a Long here, whereas IDataBlockReader.ReadBytes takes an Integer.
        ''' </summary>
        Function ReadBytes(count As Long) As Byte()
        Function ReadInt16() As Int16
        Function ReadInt32(Optional dataType As IODataType = IODataType.Any) As Int32
        Function ReadInt64(Optional dataType As IODataType = IODataType.Any) As Int64
        Function ReadUInt16() As UInt16
        Function ReadUInt32(Optional dataType As IODataType = IODataType.Any) As UInt32
        Function ReadUInt64() As UInt64
        Function ReadSingle() As Single
        Function ReadDouble() As Double
#End Region

    End Interface
End Namespace
