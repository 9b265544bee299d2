' Declares what package readers and writers share: the covered range, compression state, position,
' byte order and seeking, and disposal.
Namespace IO
    Public Interface IUBinaryIO
        Inherits IDisposable

#Region "Properties"
        ReadOnly Property DataRange As IDataRange
        ReadOnly Property IsCompressed As Boolean
        ReadOnly Property Position As Long
        ReadOnly Property Endianness As Endianness
#End Region

#Region "Methods"
        Sub Seek(offset As Long, origin As System.IO.SeekOrigin)
#End Region

    End Interface
End Namespace
