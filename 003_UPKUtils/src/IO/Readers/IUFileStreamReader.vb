Namespace IO.Readers
    ''' <summary>
    ''' A reader over a plain (uncompressed) file or byte array. It adds nothing to IUBinaryReader.
    ''' </summary>
    Public Interface IUFileStreamReader
        Inherits IUBinaryReader

    End Interface
End Namespace
