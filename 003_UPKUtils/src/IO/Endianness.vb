Namespace IO
    ''' <summary>
    ''' LittleEndian is 0, the value of a field that was never set.
    ''' </summary>
    Public Enum Endianness
        LittleEndian
        BigEndian
        ''' <summary>
        ''' Short name of LittleEndian.
        ''' </summary>
        Little = LittleEndian
        ''' <summary>
        ''' Not (yet) detected as big-endian. It is 0 like LittleEndian, because an undetected
        ''' package is read little-endian: PackageId reads the file version first under it, which
        ''' is the little-endian order.
        ''' </summary>
        Unknown = LittleEndian
    End Enum
End Namespace
