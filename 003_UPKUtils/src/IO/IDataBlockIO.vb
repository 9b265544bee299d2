' Declares disposable access to the range of one data block, with a position, seeking and the size
' that remains.
Namespace IO
    Public Interface IDataBlockIO
        Inherits IDisposable

#Region "Properties"
        ReadOnly Property Position As Long
        ReadOnly Property DataRange As IDataRange
        ReadOnly Property RemainingDataSize As Long

#End Region

#Region "Methods"
        Sub Seek(offset As Long, origin As System.IO.SeekOrigin)
#End Region

    End Interface
End Namespace
