Namespace IO
    ''' <summary>
    ''' LittleEndian is 0, the value of a field that was never set.
    ''' </summary>
    Public Enum Endianness
        LittleEndian
        BigEndian
    End Enum
End Namespace
